namespace NormeTra.UaServer;

/// <summary>
/// An interface for collection wrappers.
/// </summary>
internal interface ICollectionModelDescriptor : IObjectModelDescriptor, IModelDescriptor
{
    #region Public Properties
    /// <summary>
    /// Gets the items contained in the collection.
    /// </summary>
    /// <value>
    /// The items.
    /// </value>
    System.Collections.IEnumerable Items { get; }

    /// <summary>
    /// Gets a value indicating whether items added to the collection get nodes.
    /// </summary>
    bool CreateNodeOnCollectionChanged { get; }

    /// <summary>
    /// Gets a value indicating whether the nodes of items removed from the collection are removed.
    /// </summary>
    bool RemoveNodeOnCollectionChanged { get; }
    #endregion

    #region Abstract Methods
    /// <summary>
    /// Gets the value as published in the type model.
    /// </summary>
    /// <param name="model">The model.</param>
    /// <returns>The model descriptor for the specified model.</returns>
    IObjectModelDescriptor GetModelDescriptor(object model);

    /// <summary>
    /// Subscribes to changes to the collection.
    /// </summary>
    /// <param name="onNext">The callback invoked when the collection changes.</param>
    IDisposable SubscribeCollectionChanged(Action<System.Collections.Specialized.NotifyCollectionChangedEventArgs> onNext);
    #endregion
}
