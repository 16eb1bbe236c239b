namespace NormeTra.UaServer;

#region Enumerations
/// <summary>
/// An interface that must be implemented by the class that calls AddAddressSpaceFileModel().
/// </summary>
public interface IAddressSpaceFileMethods : IFileMethods
{
    /// <summary>
    /// Invoked when the node manager receives a ExportNamespace call on the method with the specified 'handle'.
    /// </summary>
    /// <param name="context">The context.</param>
    /// <param name="model">The object on which method is called.</param>
    /// <returns>The operation status code.</returns>
    StatusCode ExportNamespace(RequestContext context, AddressSpaceFileModel model);
}

/// <summary>
/// An interface that must be implemented by the class that calls AddAddressSpaceFileModel() if async method callbacks are required for some methods.
/// Use this interface if you plan to handle tasks asynchronous or when a cancellation of the request is required.
/// </summary>
public interface IAddressSpaceFileAsyncMethods : IFileAsyncMethods
{
    /// <summary>
    /// Invoked when the node manager receives a ExportNamespace call on the method with the specified 'handle'.
    /// </summary>
    /// <param name="context">The context.</param>
    /// <param name="model">The object on which method is called.</param>
    /// <param name="cancellationToken">The cancellation token for the current call.</param>
    /// <returns>The operation status code.</returns>
    Task<StatusCode> ExportNamespaceAsync(RequestContext context, AddressSpaceFileModel model, CancellationToken cancellationToken);
}
#endregion
