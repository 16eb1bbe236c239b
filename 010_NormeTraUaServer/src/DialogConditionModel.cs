namespace NormeTra.UaServer;

/// <summary>
/// An interface that must be implemented by the class that calls AddDialogConditionModel().
/// </summary>
public interface IDialogConditionMethods : IConditionMethods
{
    #region Public Methods
    /// <summary>
    /// Invoked when the node manager receives a Respond call on the method with the specified 'handle'.
    /// </summary>
    /// <param name="context">The context.</param>
    /// <param name="model">The object on which method is called.</param>
    /// <param name="SelectedResponse">of type Int32</param>
    /// <returns>The operation status code.</returns>
    StatusCode Respond(RequestContext context, DialogConditionModel model, int SelectedResponse);

    /// <summary>
    /// Invoked when the node manager receives a Respond2 call on the method with the specified 'handle'.
    /// </summary>
    /// <param name="context">The context.</param>
    /// <param name="model">The object on which method is called.</param>
    /// <param name="SelectedResponse">of type Int32</param>
    /// <param name="Comment">of type LocalizedText</param>
    /// <returns>The operation status code.</returns>
    StatusCode Respond2(RequestContext context, DialogConditionModel model, int SelectedResponse, LocalizedText Comment);
    #endregion
}

/// <summary>
/// An interface that must be implemented by the class that calls AddDialogConditionModel() if async method callbacks are required for some methods.
/// Use this interface if you plan to handle tasks asynchronous or when a cancellation of the request is required.
/// Note: Generated async method callbacks require asynchronous report methods.
/// </summary>
public interface IDialogConditionAsyncMethods : IConditionAsyncMethods
{
    #region Public Methods
    /// <summary>
    /// Invoked when the node manager receives a Respond call on the method with the specified 'handle'.
    /// </summary>
    /// <param name="context">The context.</param>
    /// <param name="model">The object on which method is called.</param>
    /// <param name="SelectedResponse">of type Int32</param>
    /// <param name="cancellationToken">The cancellation token for the current call.</param>
    /// <returns>The operation status code.</returns>
    Task<StatusCode> RespondAsync(RequestContext context, DialogConditionModel model, int SelectedResponse, CancellationToken cancellationToken);

    /// <summary>
    /// Invoked when the node manager receives a Respond2 call on the method with the specified 'handle'.
    /// </summary>
    /// <param name="context">The context.</param>
    /// <param name="model">The object on which method is called.</param>
    /// <param name="SelectedResponse">of type Int32</param>
    /// <param name="Comment">of type LocalizedText</param>
    /// <param name="cancellationToken">The cancellation token for the current call.</param>
    /// <returns>The operation status code.</returns>
    Task<StatusCode> Respond2Async(RequestContext context, DialogConditionModel model, int SelectedResponse, LocalizedText Comment, CancellationToken cancellationToken);
    #endregion
}
