#region Using Directives

using System;
using System.Threading;
using System.Threading.Tasks;

using NormeTra.UaBase;
using NormeTra.UaServer;

#endregion

namespace NormeTra.UaServer
{
    #region IPublishedEventsAsyncMethods Interface
    /// <summary>
    /// Defines the asynchronous methods of the PublishedEventsType Object.
    /// </summary>
    public interface IPublishedEventsAsyncMethods
    {
        /// <summary>
        /// Called when client calls the ModifyFieldSelection method.
        /// </summary>
        Task<PublishedEventsModel.ModifyFieldSelectionAsyncResult> ModifyFieldSelectionAsync(RequestContext context, PublishedEventsModel model, ConfigurationVersionDataType ConfigurationVersion, string[] FieldNameAliases, bool[] PromotedFields, SimpleAttributeOperand[] SelectedFields, CancellationToken cancellationToken);
    }
    #endregion

    #region IPublishedEventsMethods Interface
    /// <summary>
    /// Defines the methods of the PublishedEventsType Object.
    /// </summary>
    public interface IPublishedEventsMethods
    {
        /// <summary>
        /// Called when client calls the ModifyFieldSelection method.
        /// </summary>
        StatusCode ModifyFieldSelection(RequestContext context, PublishedEventsModel model, ConfigurationVersionDataType ConfigurationVersion, string[] FieldNameAliases, bool[] PromotedFields, SimpleAttributeOperand[] SelectedFields, out ConfigurationVersionDataType NewConfigurationVersion);
    }
    #endregion
}
