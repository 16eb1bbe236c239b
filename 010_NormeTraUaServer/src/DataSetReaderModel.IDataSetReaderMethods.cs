namespace NormeTra.UaServer;

#region Enumerations
/// <summary>
/// An interface that must be implemented by the class that calls AddDataSetReaderModel().
/// </summary>
public interface IDataSetReaderMethods
{
    /// <summary>
    /// Invoked when the node manager receives a CreateDataSetMirror call on the method with the specified 'handle'.
    /// </summary>
    /// <param name="context">The context.</param>
    /// <param name="model">The object on which method is called.</param>
    /// <param name="ParentNodeName">of type NormeTra.UaBase.String</param>
    /// <param name="RolePermissions">of type NormeTra.UaBase.RolePermissionType[]</param>
    /// <param name="ParentNodeId">of type NormeTra.UaBase.NodeId</param>
    /// <returns>The operation status code.</returns>
    StatusCode CreateDataSetMirror(RequestContext context, DataSetReaderModel model, string ParentNodeName, RolePermissionType[] RolePermissions, out NodeId ParentNodeId);

    /// <summary>
    /// Invoked when the node manager receives a CreateTargetVariables call on the method with the specified 'handle'.
    /// </summary>
    /// <param name="context">The context.</param>
    /// <param name="model">The object on which method is called.</param>
    /// <param name="ConfigurationVersion">of type NormeTra.UaBase.ConfigurationVersionDataType</param>
    /// <param name="TargetVariablesToAdd">of type NormeTra.UaBase.FieldTargetDataType[]</param>
    /// <param name="AddResults">of type NormeTra.UaBase.StatusCode[]</param>
    /// <returns>The operation status code.</returns>
    StatusCode CreateTargetVariables(RequestContext context, DataSetReaderModel model, ConfigurationVersionDataType ConfigurationVersion, FieldTargetDataType[] TargetVariablesToAdd, out StatusCode[] AddResults);
}

/// <summary>
/// An interface that must be implemented by the class that calls AddDataSetReaderModel() if async method callbacks are required for some methods.
/// Use this interface if you plan to handle tasks asynchronous or when a cancellation of the request is required.
/// Note: Generated async method callbacks require asynchronous report methods.
/// </summary>
public interface IDataSetReaderAsyncMethods
{
    /// <summary>
    /// Invoked when the node manager receives a CreateDataSetMirror call on the method with the specified 'handle'.
    /// </summary>
    /// <param name="context">The context.</param>
    /// <param name="model">The object on which method is called.</param>
    ///  <param name="ParentNodeName">of type NormeTra.UaBase.String</param>
    ///  <param name="RolePermissions">of type NormeTra.UaBase.RolePermissionType[]</param>
    /// <param name="cancellationToken">The cancellation token for the current call.</param>
    /// <returns>The operation status code and the output argument(s) for the method.</returns>
    Task<DataSetReaderModel.CreateDataSetMirrorAsyncResult> CreateDataSetMirrorAsync(RequestContext context, DataSetReaderModel model, string ParentNodeName, RolePermissionType[] RolePermissions, CancellationToken cancellationToken);

    /// <summary>
    /// Invoked when the node manager receives a CreateTargetVariables call on the method with the specified 'handle'.
    /// </summary>
    /// <param name="context">The context.</param>
    /// <param name="model">The object on which method is called.</param>
    /// <param name="cancellationToken">The cancellation token for the current call.</param>
    /// <returns>The operation status code and the output argument(s) for the method.</returns>
    Task<DataSetReaderModel.CreateTargetVariablesAsyncResult> CreateTargetVariablesAsync(RequestContext context, DataSetReaderModel model, ConfigurationVersionDataType ConfigurationVersion, FieldTargetDataType[] TargetVariablesToAdd, CancellationToken cancellationToken);
}
#endregion
