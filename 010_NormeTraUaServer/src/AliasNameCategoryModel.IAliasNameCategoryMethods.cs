namespace NormeTra.UaServer;

#region Enumerations
/// <summary>
/// An interface that must be implemented by the class that calls AddAliasNameCategoryModel().
/// </summary>
public interface IAliasNameCategoryMethods
{
    /// <summary>
    /// Invoked when the node manager receives a FindAlias call on the method with the specified 'handle'.
    /// </summary>
    /// <param name="context">The context.</param>
    /// <param name="model">The object on which method is called.</param>
    /// <param name="AliasNameSearchPattern">of type String</param>
    /// <param name="ReferenceTypeFilter">of type NodeId</param>
    /// <param name="AliasNodeList">of type AliasNameDataType</param>
    /// <returns>The operation status code.</returns>
    StatusCode FindAlias(RequestContext context, AliasNameCategoryModel model, string AliasNameSearchPattern, NodeId ReferenceTypeFilter, out AliasNameDataType[] AliasNodeList);
}

/// <summary>
/// An interface that must be implemented by the class that calls AddAliasNameCategoryModel() if async method callbacks are required for some methods.
/// Use this interface if you plan to handle tasks asynchronous or when a cancellation of the request is required.
/// Note: Generated async method callbacks require asynchronous report methods.
/// </summary>
public interface IAliasNameCategoryAsyncMethods
{
    /// <summary>
    /// Invoked when the node manager receives a FindAlias call on the method with the specified 'handle'.
    /// </summary>
    /// <param name="context">The context.</param>
    /// <param name="model">The object on which method is called.</param>
    ///  <param name="AliasNameSearchPattern">of type String</param>
    ///  <param name="ReferenceTypeFilter">of type NodeId</param>
    /// <param name="cancellationToken">The cancellation token for the current call.</param>
    /// <returns>The operation status code and the output argument(s) for the method.</returns>
    Task<AliasNameCategoryModel.FindAliasAsyncResult> FindAliasAsync(RequestContext context, AliasNameCategoryModel model, string AliasNameSearchPattern, NodeId ReferenceTypeFilter, CancellationToken cancellationToken);
}
#endregion
