namespace NormeTra.UaServer;

/// <summary>
/// An interface that must be implemented by the class that calls AddAlarmConditionModel().
/// </summary>
public interface IAlarmConditionMethods : IAcknowledgeableConditionMethods
{
    #region Public Methods
    /// <summary>
    /// Invoked when the node manager receives a GetGroupMemberships call on the method with the specified 'handle'.
    /// </summary>
    /// <param name="context">The context.</param>
    /// <param name="model">The object on which method is called.</param>
    /// <param name="Groups">of type NodeId</param>
    /// <returns>The operation status code.</returns>
    StatusCode GetGroupMemberships(RequestContext context, AlarmConditionModel model, out NodeId[] Groups);

    /// <summary>
    /// Invoked when the node manager receives a PlaceInService call on the method with the specified 'handle'.
    /// </summary>
    /// <param name="context">The context.</param>
    /// <param name="model">The object on which method is called.</param>
    /// <returns>The operation status code.</returns>
    StatusCode PlaceInService(RequestContext context, AlarmConditionModel model);

    /// <summary>
    /// Invoked when the node manager receives a PlaceInService2 call on the method with the specified 'handle'.
    /// </summary>
    /// <param name="context">The context.</param>
    /// <param name="model">The object on which method is called.</param>
    /// <param name="Comment">of type LocalizedText</param>
    /// <returns>The operation status code.</returns>
    StatusCode PlaceInService2(RequestContext context, AlarmConditionModel model, LocalizedText Comment);

    /// <summary>
    /// Invoked when the node manager receives a RemoveFromService call on the method with the specified 'handle'.
    /// </summary>
    /// <param name="context">The context.</param>
    /// <param name="model">The object on which method is called.</param>
    /// <returns>The operation status code.</returns>
    StatusCode RemoveFromService(RequestContext context, AlarmConditionModel model);

    /// <summary>
    /// Invoked when the node manager receives a RemoveFromService2 call on the method with the specified 'handle'.
    /// </summary>
    /// <param name="context">The context.</param>
    /// <param name="model">The object on which method is called.</param>
    /// <param name="Comment">of type LocalizedText</param>
    /// <returns>The operation status code.</returns>
    StatusCode RemoveFromService2(RequestContext context, AlarmConditionModel model, LocalizedText Comment);

    /// <summary>
    /// Invoked when the node manager receives a Reset call on the method with the specified 'handle'.
    /// </summary>
    /// <param name="context">The context.</param>
    /// <param name="model">The object on which method is called.</param>
    /// <returns>The operation status code.</returns>
    StatusCode Reset(RequestContext context, AlarmConditionModel model);

    /// <summary>
    /// Invoked when the node manager receives a Reset2 call on the method with the specified 'handle'.
    /// </summary>
    /// <param name="context">The context.</param>
    /// <param name="model">The object on which method is called.</param>
    /// <param name="Comment">of type LocalizedText</param>
    /// <returns>The operation status code.</returns>
    StatusCode Reset2(RequestContext context, AlarmConditionModel model, LocalizedText Comment);

    /// <summary>
    /// Invoked when the node manager receives a Silence call on the method with the specified 'handle'.
    /// </summary>
    /// <param name="context">The context.</param>
    /// <param name="model">The object on which method is called.</param>
    /// <returns>The operation status code.</returns>
    StatusCode Silence(RequestContext context, AlarmConditionModel model);

    /// <summary>
    /// Invoked when the node manager receives a Suppress call on the method with the specified 'handle'.
    /// </summary>
    /// <param name="context">The context.</param>
    /// <param name="model">The object on which method is called.</param>
    /// <returns>The operation status code.</returns>
    StatusCode Suppress(RequestContext context, AlarmConditionModel model);

    /// <summary>
    /// Invoked when the node manager receives a Suppress2 call on the method with the specified 'handle'.
    /// </summary>
    /// <param name="context">The context.</param>
    /// <param name="model">The object on which method is called.</param>
    /// <param name="Comment">of type LocalizedText</param>
    /// <returns>The operation status code.</returns>
    StatusCode Suppress2(RequestContext context, AlarmConditionModel model, LocalizedText Comment);

    /// <summary>
    /// Invoked when the node manager receives a Unsuppress call on the method with the specified 'handle'.
    /// </summary>
    /// <param name="context">The context.</param>
    /// <param name="model">The object on which method is called.</param>
    /// <returns>The operation status code.</returns>
    StatusCode Unsuppress(RequestContext context, AlarmConditionModel model);

    /// <summary>
    /// Invoked when the node manager receives a Unsuppress2 call on the method with the specified 'handle'.
    /// </summary>
    /// <param name="context">The context.</param>
    /// <param name="model">The object on which method is called.</param>
    /// <param name="Comment">of type LocalizedText</param>
    /// <returns>The operation status code.</returns>
    StatusCode Unsuppress2(RequestContext context, AlarmConditionModel model, LocalizedText Comment);
    #endregion
}

/// <summary>
/// An interface that must be implemented by the class that calls AddAlarmConditionModel() if async method callbacks are required for some methods.
/// Use this interface if you plan to handle tasks asynchronous or when a cancellation of the request is required.
/// Note: Generated async method callbacks require asynchronous report methods.
/// </summary>
public interface IAlarmConditionAsyncMethods : IAcknowledgeableConditionAsyncMethods
{
    #region Public Methods
    /// <summary>
    /// Invoked when the node manager receives a GetGroupMemberships call on the method with the specified 'handle'.
    /// </summary>
    /// <param name="context">The context.</param>
    /// <param name="model">The object on which method is called.</param>
    /// <param name="cancellationToken">The cancellation token for the current call.</param>
    /// <returns>The operation status code and the output argument(s) for the method.</returns>
    Task<AlarmConditionModel.GetGroupMembershipsAsyncResult> GetGroupMembershipsAsync(RequestContext context, AlarmConditionModel model, CancellationToken cancellationToken);

    /// <summary>
    /// Invoked when the node manager receives a PlaceInService call on the method with the specified 'handle'.
    /// </summary>
    /// <param name="context">The context.</param>
    /// <param name="model">The object on which method is called.</param>
    /// <param name="cancellationToken">The cancellation token for the current call.</param>
    /// <returns>The operation status code.</returns>
    Task<StatusCode> PlaceInServiceAsync(RequestContext context, AlarmConditionModel model, CancellationToken cancellationToken);

    /// <summary>
    /// Invoked when the node manager receives a PlaceInService2 call on the method with the specified 'handle'.
    /// </summary>
    /// <param name="context">The context.</param>
    /// <param name="model">The object on which method is called.</param>
    /// <param name="Comment">of type LocalizedText</param>
    /// <param name="cancellationToken">The cancellation token for the current call.</param>
    /// <returns>The operation status code.</returns>
    Task<StatusCode> PlaceInService2Async(RequestContext context, AlarmConditionModel model, LocalizedText Comment, CancellationToken cancellationToken);

    /// <summary>
    /// Invoked when the node manager receives a RemoveFromService call on the method with the specified 'handle'.
    /// </summary>
    /// <param name="context">The context.</param>
    /// <param name="model">The object on which method is called.</param>
    /// <param name="cancellationToken">The cancellation token for the current call.</param>
    /// <returns>The operation status code.</returns>
    Task<StatusCode> RemoveFromServiceAsync(RequestContext context, AlarmConditionModel model, CancellationToken cancellationToken);

    /// <summary>
    /// Invoked when the node manager receives a RemoveFromService2 call on the method with the specified 'handle'.
    /// </summary>
    /// <param name="context">The context.</param>
    /// <param name="model">The object on which method is called.</param>
    /// <param name="Comment">of type LocalizedText</param>
    /// <param name="cancellationToken">The cancellation token for the current call.</param>
    /// <returns>The operation status code.</returns>
    Task<StatusCode> RemoveFromService2Async(RequestContext context, AlarmConditionModel model, LocalizedText Comment, CancellationToken cancellationToken);

    /// <summary>
    /// Invoked when the node manager receives a Reset call on the method with the specified 'handle'.
    /// </summary>
    /// <param name="context">The context.</param>
    /// <param name="model">The object on which method is called.</param>
    /// <param name="cancellationToken">The cancellation token for the current call.</param>
    /// <returns>The operation status code.</returns>
    Task<StatusCode> ResetAsync(RequestContext context, AlarmConditionModel model, CancellationToken cancellationToken);

    /// <summary>
    /// Invoked when the node manager receives a Reset2 call on the method with the specified 'handle'.
    /// </summary>
    /// <param name="context">The context.</param>
    /// <param name="model">The object on which method is called.</param>
    /// <param name="Comment">of type LocalizedText</param>
    /// <param name="cancellationToken">The cancellation token for the current call.</param>
    /// <returns>The operation status code.</returns>
    Task<StatusCode> Reset2Async(RequestContext context, AlarmConditionModel model, LocalizedText Comment, CancellationToken cancellationToken);

    /// <summary>
    /// Invoked when the node manager receives a Silence call on the method with the specified 'handle'.
    /// </summary>
    /// <param name="context">The context.</param>
    /// <param name="model">The object on which method is called.</param>
    /// <param name="cancellationToken">The cancellation token for the current call.</param>
    /// <returns>The operation status code.</returns>
    Task<StatusCode> SilenceAsync(RequestContext context, AlarmConditionModel model, CancellationToken cancellationToken);

    /// <summary>
    /// Invoked when the node manager receives a Suppress call on the method with the specified 'handle'.
    /// </summary>
    /// <param name="context">The context.</param>
    /// <param name="model">The object on which method is called.</param>
    /// <param name="cancellationToken">The cancellation token for the current call.</param>
    /// <returns>The operation status code.</returns>
    Task<StatusCode> SuppressAsync(RequestContext context, AlarmConditionModel model, CancellationToken cancellationToken);

    /// <summary>
    /// Invoked when the node manager receives a Suppress2 call on the method with the specified 'handle'.
    /// </summary>
    /// <param name="context">The context.</param>
    /// <param name="model">The object on which method is called.</param>
    /// <param name="Comment">of type LocalizedText</param>
    /// <param name="cancellationToken">The cancellation token for the current call.</param>
    /// <returns>The operation status code.</returns>
    Task<StatusCode> Suppress2Async(RequestContext context, AlarmConditionModel model, LocalizedText Comment, CancellationToken cancellationToken);

    /// <summary>
    /// Invoked when the node manager receives a Unsuppress call on the method with the specified 'handle'.
    /// </summary>
    /// <param name="context">The context.</param>
    /// <param name="model">The object on which method is called.</param>
    /// <param name="cancellationToken">The cancellation token for the current call.</param>
    /// <returns>The operation status code.</returns>
    Task<StatusCode> UnsuppressAsync(RequestContext context, AlarmConditionModel model, CancellationToken cancellationToken);

    /// <summary>
    /// Invoked when the node manager receives a Unsuppress2 call on the method with the specified 'handle'.
    /// </summary>
    /// <param name="context">The context.</param>
    /// <param name="model">The object on which method is called.</param>
    /// <param name="Comment">of type LocalizedText</param>
    /// <param name="cancellationToken">The cancellation token for the current call.</param>
    /// <returns>The operation status code.</returns>
    Task<StatusCode> Unsuppress2Async(RequestContext context, AlarmConditionModel model, LocalizedText Comment, CancellationToken cancellationToken);
    #endregion
}
