namespace NormeTra.UaServer;

/// <summary>
/// A method that creates an AggregateCaculator instance.
/// </summary>
public delegate IAggregateCalculator AggregatorFactory(
    NodeId aggregateId,
    DateTime startTime,
    DateTime endTime,
    double processingInterval,
    bool stepped,
    AggregateConfiguration configuration);
