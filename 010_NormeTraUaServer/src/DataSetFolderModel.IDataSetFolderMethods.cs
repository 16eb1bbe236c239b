namespace NormeTra.UaServer;

#region Enumerations
/// <summary>
/// An interface that must be implemented by the class that calls AddDataSetFolderModel().
/// </summary>
public interface IDataSetFolderMethods
{
    /// <summary>
    /// Invoked when the node manager receives a AddDataSetFolder call on the method with the specified 'handle'.
    /// </summary>
    /// <param name="context">The context.</param>
    /// <param name="model">The object on which method is called.</param>
    /// <param name="Name">of type NormeTra.UaBase.String</param>
    /// <param name="DataSetFolderNodeId">of type NormeTra.UaBase.NodeId</param>
    /// <returns>The operation status code.</returns>
    StatusCode AddDataSetFolder(RequestContext context, DataSetFolderModel model, string Name, out NodeId DataSetFolderNodeId);

    /// <summary>
    /// Invoked when the node manager receives a AddPublishedDataItems call on the method with the specified 'handle'.
    /// </summary>
    /// <param name="context">The context.</param>
    /// <param name="model">The object on which method is called.</param>
    /// <param name="Name">of type NormeTra.UaBase.String</param>
    /// <param name="FieldNameAliases">of type NormeTra.UaBase.String[]</param>
    /// <param name="FieldFlags">of type NormeTra.UaBase.DataSetFieldFlags[]</param>
    /// <param name="VariablesToAdd">of type NormeTra.UaBase.PublishedVariableDataType[]</param>
    /// <param name="DataSetNodeId">of type NormeTra.UaBase.NodeId</param>
    /// <param name="ConfigurationVersion">of type NormeTra.UaBase.ConfigurationVersionDataType</param>
    /// <param name="AddResults">of type NormeTra.UaBase.StatusCode[]</param>
    /// <returns>The operation status code.</returns>
    StatusCode AddPublishedDataItems(RequestContext context, DataSetFolderModel model, string Name, string[] FieldNameAliases, DataSetFieldFlags[] FieldFlags, PublishedVariableDataType[] VariablesToAdd, out NodeId DataSetNodeId, out ConfigurationVersionDataType ConfigurationVersion, out StatusCode[] AddResults);

    /// <summary>
    /// Invoked when the node manager receives a AddPublishedDataItemsTemplate call on the method with the specified 'handle'.
    /// </summary>
    /// <param name="context">The context.</param>
    /// <param name="model">The object on which method is called.</param>
    /// <param name="Name">of type NormeTra.UaBase.String</param>
    /// <param name="DataSetMetaData">of type NormeTra.UaBase.DataSetMetaDataType</param>
    /// <param name="VariablesToAdd">of type NormeTra.UaBase.PublishedVariableDataType[]</param>
    /// <param name="DataSetNodeId">of type NormeTra.UaBase.NodeId</param>
    /// <param name="AddResults">of type NormeTra.UaBase.StatusCode[]</param>
    /// <returns>The operation status code.</returns>
    StatusCode AddPublishedDataItemsTemplate(RequestContext context, DataSetFolderModel model, string Name, DataSetMetaDataType DataSetMetaData, PublishedVariableDataType[] VariablesToAdd, out NodeId DataSetNodeId, out StatusCode[] AddResults);

    /// <summary>
    /// Invoked when the node manager receives a AddPublishedEvents call on the method with the specified 'handle'.
    /// </summary>
    /// <param name="context">The context.</param>
    /// <param name="model">The object on which method is called.</param>
    /// <param name="Name">of type NormeTra.UaBase.String</param>
    /// <param name="EventNotifier">of type NormeTra.UaBase.NodeId</param>
    /// <param name="FieldNameAliases">of type NormeTra.UaBase.String[]</param>
    /// <param name="FieldFlags">of type NormeTra.UaBase.DataSetFieldFlags[]</param>
    /// <param name="SelectedFields">of type NormeTra.UaBase.SimpleAttributeOperand[]</param>
    /// <param name="Filter">of type NormeTra.UaBase.ContentFilter</param>
    /// <param name="DataSetNodeId">of type NormeTra.UaBase.NodeId</param>
    /// <param name="ConfigurationVersion">of type NormeTra.UaBase.ConfigurationVersionDataType</param>
    /// <returns>The operation status code.</returns>
    StatusCode AddPublishedEvents(RequestContext context, DataSetFolderModel model, string Name, NodeId EventNotifier, string[] FieldNameAliases, DataSetFieldFlags[] FieldFlags, SimpleAttributeOperand[] SelectedFields, ContentFilter Filter, out ConfigurationVersionDataType ConfigurationVersion, out NodeId DataSetNodeId);

    /// <summary>
    /// Invoked when the node manager receives a AddPublishedEventsTemplate call on the method with the specified 'handle'.
    /// </summary>
    /// <param name="context">The context.</param>
    /// <param name="model">The object on which method is called.</param>
    /// <param name="Name">of type NormeTra.UaBase.String</param>
    /// <param name="DataSetMetaData">of type NormeTra.UaBase.DataSetMetaDataType</param>
    /// <param name="EventNotifier">of type NormeTra.UaBase.NodeId</param>
    /// <param name="SelectedFields">of type NormeTra.UaBase.SimpleAttributeOperand[]</param>
    /// <param name="Filter">of type NormeTra.UaBase.ContentFilter</param>
    /// <param name="DataSetNodeId">of type NormeTra.UaBase.NodeId</param>
    /// <returns>The operation status code.</returns>
    StatusCode AddPublishedEventsTemplate(RequestContext context, DataSetFolderModel model, string Name, DataSetMetaDataType DataSetMetaData, NodeId EventNotifier, SimpleAttributeOperand[] SelectedFields, ContentFilter Filter, out NodeId DataSetNodeId);

    /// <summary>
    /// Invoked when the node manager receives a RemoveDataSetFolder call on the method with the specified 'handle'.
    /// </summary>
    /// <param name="context">The context.</param>
    /// <param name="model">The object on which method is called.</param>
    /// <param name="DataSetFolderNodeId">of type NormeTra.UaBase.NodeId</param>
    /// <returns>The operation status code.</returns>
    StatusCode RemoveDataSetFolder(RequestContext context, DataSetFolderModel model, NodeId DataSetFolderNodeId);

    /// <summary>
    /// Invoked when the node manager receives a RemovePublishedDataSet call on the method with the specified 'handle'.
    /// </summary>
    /// <param name="context">The context.</param>
    /// <param name="model">The object on which method is called.</param>
    /// <param name="DataSetNodeId">of type NormeTra.UaBase.NodeId</param>
    /// <returns>The operation status code.</returns>
    StatusCode RemovePublishedDataSet(RequestContext context, DataSetFolderModel model, NodeId DataSetNodeId);
}

/// <summary>
/// An interface that must be implemented by the class that calls AddDataSetFolderModel() if async method callbacks are required for some methods.
/// Use this interface if you plan to handle tasks asynchronous or when a cancellation of the request is required.
/// Note: Generated async method callbacks require asynchronous report methods.
/// </summary>
public interface IDataSetFolderAsyncMethods
{
    /// <summary>
    /// Invoked when the node manager receives a AddDataSetFolder call on the method with the specified 'handle'.
    /// </summary>
    /// <param name="context">The context.</param>
    /// <param name="model">The object on which method is called.</param>
    ///  <param name="Name">of type NormeTra.UaBase.String</param>
    /// <param name="cancellationToken">The cancellation token for the current call.</param>
    /// <returns>The operation status code and the output argument(s) for the method.</returns>
    Task<DataSetFolderModel.AddDataSetFolderAsyncResult> AddDataSetFolderAsync(RequestContext context, DataSetFolderModel model, string Name, CancellationToken cancellationToken);

    /// <summary>
    /// Invoked when the node manager receives a AddPublishedDataItems call on the method with the specified 'handle'.
    /// </summary>
    /// <param name="context">The context.</param>
    /// <param name="model">The object on which method is called.</param>
    ///  <param name="Name">of type NormeTra.UaBase.String</param>
    ///  <param name="FieldNameAliases">of type NormeTra.UaBase.String[]</param>
    ///  <param name="FieldFlags">of type NormeTra.UaBase.DataSetFieldFlags[]</param>
    ///  <param name="VariablesToAdd">of type NormeTra.UaBase.PublishedVariableDataType[]</param>
    /// <param name="cancellationToken">The cancellation token for the current call.</param>
    /// <returns>The operation status code and the output argument(s) for the method.</returns>
    Task<DataSetFolderModel.AddPublishedDataItemsAsyncResult> AddPublishedDataItemsAsync(RequestContext context, DataSetFolderModel model, string Name, string[] FieldNameAliases, DataSetFieldFlags[] FieldFlags, PublishedVariableDataType[] VariablesToAdd, CancellationToken cancellationToken);

    /// <summary>
    /// Invoked when the node manager receives a AddPublishedDataItemsTemplate call on the method with the specified 'handle'.
    /// </summary>
    /// <param name="context">The context.</param>
    /// <param name="model">The object on which method is called.</param>
    ///  <param name="Name">of type NormeTra.UaBase.String</param>
    ///  <param name="DataSetMetaData">of type NormeTra.UaBase.DataSetMetaDataType</param>
    ///  <param name="VariablesToAdd">of type NormeTra.UaBase.PublishedVariableDataType[]</param>
    /// <param name="cancellationToken">The cancellation token for the current call.</param>
    /// <returns>The operation status code and the output argument(s) for the method.</returns>
    Task<DataSetFolderModel.AddPublishedDataItemsTemplateAsyncResult> AddPublishedDataItemsTemplateAsync(RequestContext context, DataSetFolderModel model, string Name, DataSetMetaDataType DataSetMetaData, PublishedVariableDataType[] VariablesToAdd, CancellationToken cancellationToken);

    /// <summary>
    /// Invoked when the node manager receives a AddPublishedEvents call on the method with the specified 'handle'.
    /// </summary>
    /// <param name="context">The context.</param>
    /// <param name="model">The object on which method is called.</param>
    ///  <param name="Name">of type NormeTra.UaBase.String</param>
    ///  <param name="EventNotifier">of type NormeTra.UaBase.NodeId</param>
    ///  <param name="FieldNameAliases">of type NormeTra.UaBase.String[]</param>
    ///  <param name="FieldFlags">of type NormeTra.UaBase.DataSetFieldFlags[]</param>
    ///  <param name="SelectedFields">of type NormeTra.UaBase.SimpleAttributeOperand[]</param>
    ///  <param name="Filter">of type NormeTra.UaBase.ContentFilter</param>
    /// <param name="cancellationToken">The cancellation token for the current call.</param>
    /// <returns>The operation status code and the output argument(s) for the method.</returns>
    Task<DataSetFolderModel.AddPublishedEventsAsyncResult> AddPublishedEventsAsync(RequestContext context, DataSetFolderModel model, string Name, NodeId EventNotifier, string[] FieldNameAliases, DataSetFieldFlags[] FieldFlags, SimpleAttributeOperand[] SelectedFields, ContentFilter Filter, CancellationToken cancellationToken);

    /// <summary>
    /// Invoked when the node manager receives a AddPublishedEventsTemplate call on the method with the specified 'handle'.
    /// </summary>
    /// <param name="context">The context.</param>
    /// <param name="model">The object on which method is called.</param>
    ///  <param name="Name">of type NormeTra.UaBase.String</param>
    ///  <param name="DataSetMetaData">of type NormeTra.UaBase.DataSetMetaDataType</param>
    ///  <param name="EventNotifier">of type NormeTra.UaBase.NodeId</param>
    ///  <param name="SelectedFields">of type NormeTra.UaBase.SimpleAttributeOperand[]</param>
    ///  <param name="Filter">of type NormeTra.UaBase.ContentFilter</param>
    /// <param name="cancellationToken">The cancellation token for the current call.</param>
    /// <returns>The operation status code and the output argument(s) for the method.</returns>
    Task<DataSetFolderModel.AddPublishedEventsTemplateAsyncResult> AddPublishedEventsTemplateAsync(RequestContext context, DataSetFolderModel model, string Name, DataSetMetaDataType DataSetMetaData, NodeId EventNotifier, SimpleAttributeOperand[] SelectedFields, ContentFilter Filter, CancellationToken cancellationToken);

    /// <summary>
    /// Invoked when the node manager receives a RemoveDataSetFolder call on the method with the specified 'handle'.
    /// </summary>
    /// <param name="context">The context.</param>
    /// <param name="model">The object on which method is called.</param>
    ///  <param name="DataSetFolderNodeId">of type NormeTra.UaBase.NodeId</param>
    /// <param name="cancellationToken">The cancellation token for the current call.</param>
    /// <returns>The operation status code.</returns>
    Task<StatusCode> RemoveDataSetFolderAsync(RequestContext context, DataSetFolderModel model, NodeId DataSetFolderNodeId, CancellationToken cancellationToken);

    /// <summary>
    /// Invoked when the node manager receives a RemovePublishedDataSet call on the method with the specified 'handle'.
    /// </summary>
    /// <param name="context">The context.</param>
    /// <param name="model">The object on which method is called.</param>
    ///  <param name="DataSetNodeId">of type NormeTra.UaBase.NodeId</param>
    /// <param name="cancellationToken">The cancellation token for the current call.</param>
    /// <returns>The operation status code.</returns>
    Task<StatusCode> RemovePublishedDataSetAsync(RequestContext context, DataSetFolderModel model, NodeId DataSetNodeId, CancellationToken cancellationToken);
}
#endregion
