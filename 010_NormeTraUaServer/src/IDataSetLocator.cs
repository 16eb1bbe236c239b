namespace NormeTra.UaServer;

/// <summary>
/// Finds published and subscribed data sets by name.
/// </summary>
internal interface IDataSetLocator
{
    /// <summary>
    /// Finds a published data set.
    /// </summary>
    /// <param name="name">The name of the data set.</param>
    /// <returns>The published data set.</returns>
    IPublishedDataSet FindPublishedDataSet(string name);

    /// <summary>
    /// Finds a subscribed data set.
    /// </summary>
    /// <param name="name">The name of the data set.</param>
    /// <returns>The subscribed data set.</returns>
    ISubscribedDataSet FindSubscribedDataSet(string name);
}
