namespace NormeTra.UaServer;

#region Enumerations
/// <summary>
/// An interface that must be implemented by the class that calls AddAlarmMetricsModel().
/// </summary>
public interface IAlarmMetricsMethods
{
    /// <summary>
    /// Invoked when the node manager receives a Reset call on the method with the specified 'handle'.
    /// </summary>
    /// <param name="context">The context.</param>
    /// <param name="model">The object on which method is called.</param>
    /// <returns>The operation status code.</returns>
    StatusCode Reset(RequestContext context, AlarmMetricsModel model);
}

/// <summary>
/// An interface that must be implemented by the class that calls AddAlarmMetricsModel() if async method callbacks are required for some methods.
/// Use this interface if you plan to handle tasks asynchronous or when a cancellation of the request is required.
/// The asynchronous methods will primarily be used by the internal redundancy handling.
/// </summary>
public interface IAlarmMetricsAsyncMethods
{
    /// <summary>
    /// Invoked when the node manager receives a Reset call on the method with the specified 'handle'.
    /// </summary>
    /// <param name="context">The context.</param>
    /// <param name="model">The object on which method is called.</param>
    /// <param name="cancellationToken">The cancellation token for the current call.</param>
    /// <returns>The operation status code.</returns>
    Task<StatusCode> ResetAsync(RequestContext context, AlarmMetricsModel model, CancellationToken cancellationToken);
}
#endregion
