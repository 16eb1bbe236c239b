namespace NormeTra.UaServer;

/// <summary>
/// An interface for attribute wrappers.
/// </summary>
internal interface IAsyncMethodsModelDescriptor : IModelDescriptor
{
    #region Public Properties
    /// <summary>
    /// Gets the model dispatcher class.
    /// </summary>
    /// <value>
    /// The model dispatcher.
    /// </value>
    IAsyncMethodDispatcher AsyncMethodDispatcher { get; }
    #endregion
}
