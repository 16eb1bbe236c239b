namespace NormeTra.UaServer;

/// <summary>
/// An event that contains information about the current state of a condition.
/// </summary>
public interface ICondition
{
    #region Abstract Methods
    /// <summary>
    /// Gets a value indicating whether the condition should be retained for down-level clients.
    /// </summary>
    /// <value>
    ///   <c>true</c> if retain; otherwise, <c>false</c>.
    /// </value>
    bool Retain { get; }

    /// <summary>
    /// Gets the source node for the condition.
    /// </summary>
    /// <value>
    /// The source node.
    /// </value>
    NodeId SourceNode { get; }

    /// <summary>
    /// Creates a event that to report the condition.
    /// </summary>
    /// <param name="manager">The filter manager.</param>
    /// <param name="autoGenerateEventIdAndTime">if set to <c>true</c> generate event id and time.</param>
    /// <returns></returns>
    GenericEvent CreateEvent(FilterManager manager, bool autoGenerateEventIdAndTime);
    #endregion
}

/// <summary>
/// An interface that must be implemented by the class that calls AddConditionModel().
/// </summary>
public interface IConditionMethods
{
    /// <summary>
    /// Invoked when the node manager receives a AddComment call on the method with the specified 'handle'.
    /// </summary>
    /// <param name="context">The context.</param>
    /// <param name="model">The object on which method is called.</param>
    /// <param name="EventId">of type ByteString</param>
    /// <param name="Comment">of type LocalizedText</param>
    /// <returns>The operation status code.</returns>
    StatusCode AddComment(RequestContext context, ConditionModel model, byte[] EventId, LocalizedText Comment);

    /// <summary>
    /// Invoked when the node manager receives a Disable call on the method with the specified 'handle'.
    /// </summary>
    /// <param name="context">The context.</param>
    /// <param name="model">The object on which method is called.</param>
    /// <returns>The operation status code.</returns>
    StatusCode Disable(RequestContext context, ConditionModel model);

    /// <summary>
    /// Invoked when the node manager receives a Enable call on the method with the specified 'handle'.
    /// </summary>
    /// <param name="context">The context.</param>
    /// <param name="model">The object on which method is called.</param>
    /// <returns>The operation status code.</returns>
    StatusCode Enable(RequestContext context, ConditionModel model);
}

/// <summary>
/// An interface that must be implemented by the class that calls AddConditionModel() if async method callbacks are required for some methods.
/// Use this interface if you plan to handle tasks asynchronous or when a cancellation of the request is required.
/// Note: Generated async method callbacks require asynchronous report methods.
/// </summary>
public interface IConditionAsyncMethods
{
    /// <summary>
    /// Invoked when the node manager receives a AddComment call on the method with the specified 'handle'.
    /// </summary>
    /// <param name="context">The context.</param>
    /// <param name="model">The object on which method is called.</param>
    /// <param name="EventId">of type ByteString</param>
    /// <param name="Comment">of type LocalizedText</param>
    /// <param name="cancellationToken">The cancellation token for the current call.</param>
    /// <returns>The operation status code.</returns>
    Task<StatusCode> AddCommentAsync(RequestContext context, ConditionModel model, byte[] EventId, LocalizedText Comment, CancellationToken cancellationToken);

    /// <summary>
    /// Invoked when the node manager receives a Disable call on the method with the specified 'handle'.
    /// </summary>
    /// <param name="context">The context.</param>
    /// <param name="model">The object on which method is called.</param>
    /// <param name="cancellationToken">The cancellation token for the current call.</param>
    /// <returns>The operation status code.</returns>
    Task<StatusCode> DisableAsync(RequestContext context, ConditionModel model, CancellationToken cancellationToken);

    /// <summary>
    /// Invoked when the node manager receives a Enable call on the method with the specified 'handle'.
    /// </summary>
    /// <param name="context">The context.</param>
    /// <param name="model">The object on which method is called.</param>
    /// <param name="cancellationToken">The cancellation token for the current call.</param>
    /// <returns>The operation status code.</returns>
    Task<StatusCode> EnableAsync(RequestContext context, ConditionModel model, CancellationToken cancellationToken);
}
