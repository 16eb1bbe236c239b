namespace NormeTra.UaServer;

/// <summary>
/// An interface that must be implemented by the class that calls AddAcknowledgeableConditionModel().
/// </summary>
public interface IAcknowledgeableConditionMethods : IConditionMethods
{
    /// <summary>
    /// Invoked when the node manager receives a Acknowledge call on the method with the specified 'handle'.
    /// </summary>
    /// <param name="context">The context.</param>
    /// <param name="model">The object on which method is called.</param>
    /// <param name="EventId">of type ByteString</param>
    /// <param name="Comment">of type LocalizedText</param>
    /// <returns>The operation status code.</returns>
    StatusCode Acknowledge(RequestContext context, AcknowledgeableConditionModel model, byte[] EventId, LocalizedText Comment);

    /// <summary>
    /// Invoked when the node manager receives a Confirm call on the method with the specified 'handle'.
    /// </summary>
    /// <param name="context">The context.</param>
    /// <param name="model">The object on which method is called.</param>
    /// <param name="EventId">of type ByteString</param>
    /// <param name="Comment">of type LocalizedText</param>
    /// <returns>The operation status code.</returns>
    StatusCode Confirm(RequestContext context, AcknowledgeableConditionModel model, byte[] EventId, LocalizedText Comment);
}

/// <summary>
/// An interface that must be implemented by the class that calls AddAcknowledgeableConditionModel() if async method callbacks are required for some methods.
/// Use this interface if you plan to handle tasks asynchronous or when a cancellation of the request is required.
/// Note: Generated async method callbacks require asynchronous report methods.
/// </summary>
public interface IAcknowledgeableConditionAsyncMethods : IConditionAsyncMethods
{
    /// <summary>
    /// Invoked when the node manager receives a Acknowledge call on the method with the specified 'handle'.
    /// </summary>
    /// <param name="context">The context.</param>
    /// <param name="model">The object on which method is called.</param>
    /// <param name="EventId">of type ByteString</param>
    /// <param name="Comment">of type LocalizedText</param>
    /// <param name="cancellationToken">The cancellation token for the current call.</param>
    /// <returns>The operation status code.</returns>
    Task<StatusCode> AcknowledgeAsync(RequestContext context, AcknowledgeableConditionModel model, byte[] EventId, LocalizedText Comment, CancellationToken cancellationToken);

    /// <summary>
    /// Invoked when the node manager receives a Confirm call on the method with the specified 'handle'.
    /// </summary>
    /// <param name="context">The context.</param>
    /// <param name="model">The object on which method is called.</param>
    /// <param name="EventId">of type ByteString</param>
    /// <param name="Comment">of type LocalizedText</param>
    /// <param name="cancellationToken">The cancellation token for the current call.</param>
    /// <returns>The operation status code.</returns>
    Task<StatusCode> ConfirmAsync(RequestContext context, AcknowledgeableConditionModel model, byte[] EventId, LocalizedText Comment, CancellationToken cancellationToken);
}
