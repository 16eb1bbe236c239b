namespace NormeTra.UaServer;

#region Enumerations
/// <summary>
/// An interface that must be implemented by the class that calls AddCertificateGroupModel().
/// </summary>
public interface ICertificateGroupMethods
{
    /// <summary>
    /// Invoked when the node manager receives a GetRejectedList call on the method with the specified 'handle'.
    /// </summary>
    /// <param name="context">The context.</param>
    /// <param name="model">The object on which method is called.</param>
    /// <param name="Certificates">of type ByteString</param>
    /// <returns>The operation status code.</returns>
    StatusCode GetRejectedList(RequestContext context, CertificateGroupModel model, out byte[][] Certificates);
}

/// <summary>
/// An interface that must be implemented by the class that calls AddCertificateGroupModel() if async method callbacks are required for some methods.
/// Use this interface if you plan to handle tasks asynchronous or when a cancellation of the request is required.
/// Note: Generated async method callbacks require asynchronous report methods.
/// </summary>
public interface ICertificateGroupAsyncMethods
{
    /// <summary>
    /// Invoked when the node manager receives a GetRejectedList call on the method with the specified 'handle'.
    /// </summary>
    /// <param name="context">The context.</param>
    /// <param name="model">The object on which method is called.</param>
    /// <param name="cancellationToken">The cancellation token for the current call.</param>
    /// <returns>The operation status code and the output argument(s) for the method.</returns>
    Task<CertificateGroupModel.GetRejectedListAsyncResult> GetRejectedListAsync(RequestContext context, CertificateGroupModel model, CancellationToken cancellationToken);
}
#endregion
