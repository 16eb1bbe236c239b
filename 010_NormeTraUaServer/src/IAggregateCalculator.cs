namespace NormeTra.UaServer;

/// <summary>
/// Calculates aggregate values from raw values.
/// </summary>
public interface IAggregateCalculator
{
    /// <summary>
    /// Gets the identifier of the aggregate.
    /// </summary>
    NodeId AggregateId { get; }

    /// <summary>
    /// Queues a raw value for processing.
    /// </summary>
    /// <param name="value">The raw value.</param>
    /// <returns>True if the value was queued.</returns>
    bool QueueRawValue(DataValue value);

    /// <summary>
    /// Returns the next processed value.
    /// </summary>
    /// <param name="returnPartial">If set to <c>true</c> a partial interval is returned.</param>
    /// <returns>The processed value.</returns>
    DataValue GetProcessedValue(bool returnPartial);

    /// <summary>
    /// Checks whether the end time has passed.
    /// </summary>
    /// <param name="currentTime">The current time.</param>
    /// <returns>True if the end time has passed.</returns>
    bool HasEndTimePassed(DateTime currentTime);
}
