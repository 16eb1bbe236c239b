namespace NormeTra.UaServer;

#region Enumerations
/// <summary>
/// An interface that must be implemented by the class that calls AddExtensionFieldsModel().
/// </summary>
public interface IExtensionFieldsMethods
{
    /// <summary>
    /// Invoked when the node manager receives a AddExtensionField call on the method with the specified 'handle'.
    /// </summary>
    /// <param name="context">The context.</param>
    /// <param name="model">The object on which method is called.</param>
    /// <param name="FieldName">of type QualifiedName</param>
    /// <param name="FieldValue">of type Variant</param>
    /// <param name="FieldId">of type NodeId</param>
    /// <returns>The operation status code.</returns>
    StatusCode AddExtensionField(RequestContext context, ExtensionFieldsModel model, QualifiedName FieldName, Variant FieldValue, out NodeId FieldId);

    /// <summary>
    /// Invoked when the node manager receives a RemoveExtensionField call on the method with the specified 'handle'.
    /// </summary>
    /// <param name="context">The context.</param>
    /// <param name="model">The object on which method is called.</param>
    /// <param name="FieldId">of type NodeId</param>
    /// <returns>The operation status code.</returns>
    StatusCode RemoveExtensionField(RequestContext context, ExtensionFieldsModel model, NodeId FieldId);
}

/// <summary>
/// An interface that must be implemented by the class that calls AddExtensionFieldsModel() if async method callbacks are required for some methods.
/// Use this interface if you plan to handle tasks asynchronous or when a cancellation of the request is required.
/// Note: Generated async method callbacks require asynchronous report methods.
/// </summary>
public interface IExtensionFieldsAsyncMethods
{
    /// <summary>
    /// Invoked when the node manager receives a AddExtensionField call on the method with the specified 'handle'.
    /// </summary>
    /// <param name="context">The context.</param>
    /// <param name="model">The object on which method is called.</param>
    ///  <param name="FieldName">of type QualifiedName</param>
    ///  <param name="FieldValue">of type Variant</param>
    /// <param name="cancellationToken">The cancellation token for the current call.</param>
    /// <returns>The operation status code and the output argument(s) for the method.</returns>
    Task<ExtensionFieldsModel.AddExtensionFieldAsyncResult> AddExtensionFieldAsync(RequestContext context, ExtensionFieldsModel model, QualifiedName FieldName, Variant FieldValue, CancellationToken cancellationToken);

    /// <summary>
    /// Invoked when the node manager receives a RemoveExtensionField call on the method with the specified 'handle'.
    /// </summary>
    /// <param name="context">The context.</param>
    /// <param name="model">The object on which method is called.</param>
    ///  <param name="FieldId">of type NodeId</param>
    /// <param name="cancellationToken">The cancellation token for the current call.</param>
    /// <returns>The operation status code.</returns>
    Task<StatusCode> RemoveExtensionFieldAsync(RequestContext context, ExtensionFieldsModel model, NodeId FieldId, CancellationToken cancellationToken);
}
#endregion
