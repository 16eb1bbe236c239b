#region Using Directives

using System;
using System.Threading;
using System.Threading.Tasks;

using NormeTra.UaBase;
using NormeTra.UaServer;

#endregion

namespace NormeTra.UaServer
{
    #region IPublishedDataItemsAsyncMethods Interface
    /// <summary>
    /// Defines the asynchronous methods of the PublishedDataItemsType Object.
    /// </summary>
    public interface IPublishedDataItemsAsyncMethods
    {
        /// <summary>
        /// Called when client calls the AddVariables method.
        /// </summary>
        Task<PublishedDataItemsModel.AddVariablesAsyncResult> AddVariablesAsync(RequestContext context, PublishedDataItemsModel model, ConfigurationVersionDataType ConfigurationVersion, string[] FieldNameAliases, bool[] PromotedFields, PublishedVariableDataType[] VariablesToAdd, CancellationToken cancellationToken);

        /// <summary>
        /// Called when client calls the RemoveVariables method.
        /// </summary>
        Task<PublishedDataItemsModel.RemoveVariablesAsyncResult> RemoveVariablesAsync(RequestContext context, PublishedDataItemsModel model, ConfigurationVersionDataType ConfigurationVersion, uint[] VariablesToRemove, CancellationToken cancellationToken);
    }
    #endregion

    #region IPublishedDataItemsMethods Interface
    /// <summary>
    /// Defines the methods of the PublishedDataItemsType Object.
    /// </summary>
    public interface IPublishedDataItemsMethods
    {
        /// <summary>
        /// Called when client calls the AddVariables method.
        /// </summary>
        StatusCode AddVariables(RequestContext context, PublishedDataItemsModel model, ConfigurationVersionDataType ConfigurationVersion, string[] FieldNameAliases, bool[] PromotedFields, PublishedVariableDataType[] VariablesToAdd, out ConfigurationVersionDataType NewConfigurationVersion, out StatusCode[] AddResults);

        /// <summary>
        /// Called when client calls the RemoveVariables method.
        /// </summary>
        StatusCode RemoveVariables(RequestContext context, PublishedDataItemsModel model, ConfigurationVersionDataType ConfigurationVersion, uint[] VariablesToRemove, out ConfigurationVersionDataType NewConfigurationVersion, out StatusCode[] RemoveResults);
    }
    #endregion
}
