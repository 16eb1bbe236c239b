#region Using Directives

using System;
using System.Threading;
using System.Threading.Tasks;
using NormeTra.UaBase;
using NormeTra.UaServer;

#endregion

namespace NormeTra.UaServer
{
    #region ISubscribedDataSetFolderAsyncMethods Interface
    /// <summary>
    /// Defines the asynchronous methods of the SubscribedDataSetFolderType Object.
    /// </summary>
    public interface ISubscribedDataSetFolderAsyncMethods
    {
        /// <summary>
        /// Called when client calls the AddDataSetFolder method.
        /// </summary>
        Task<SubscribedDataSetFolderModel.AddDataSetFolderAsyncResult> AddDataSetFolderAsync(RequestContext context, SubscribedDataSetFolderModel model, string Name, CancellationToken cancellationToken);

        /// <summary>
        /// Called when client calls the AddSubscribedDataSet method.
        /// </summary>
        Task<SubscribedDataSetFolderModel.AddSubscribedDataSetAsyncResult> AddSubscribedDataSetAsync(RequestContext context, SubscribedDataSetFolderModel model, StandaloneSubscribedDataSetDataType SubscribedDataSet, CancellationToken cancellationToken);

        /// <summary>
        /// Called when client calls the RemoveDataSetFolder method.
        /// </summary>
        Task<StatusCode> RemoveDataSetFolderAsync(RequestContext context, SubscribedDataSetFolderModel model, NodeId DataSetFolderNodeId, CancellationToken cancellationToken);

        /// <summary>
        /// Called when client calls the RemoveSubscribedDataSet method.
        /// </summary>
        Task<StatusCode> RemoveSubscribedDataSetAsync(RequestContext context, SubscribedDataSetFolderModel model, NodeId SubscribedDataSetNodeId, CancellationToken cancellationToken);
    }
    #endregion

    #region ISubscribedDataSetFolderMethods Interface
    /// <summary>
    /// Defines the methods of the SubscribedDataSetFolderType Object.
    /// </summary>
    public interface ISubscribedDataSetFolderMethods
    {
        /// <summary>
        /// Called when client calls the AddDataSetFolder method.
        /// </summary>
        StatusCode AddDataSetFolder(RequestContext context, SubscribedDataSetFolderModel model, string Name, out NodeId DataSetFolderNodeId);

        /// <summary>
        /// Called when client calls the AddSubscribedDataSet method.
        /// </summary>
        StatusCode AddSubscribedDataSet(RequestContext context, SubscribedDataSetFolderModel model, StandaloneSubscribedDataSetDataType SubscribedDataSet, out NodeId SubscribedDataSetNodeId);

        /// <summary>
        /// Called when client calls the RemoveDataSetFolder method.
        /// </summary>
        StatusCode RemoveDataSetFolder(RequestContext context, SubscribedDataSetFolderModel model, NodeId DataSetFolderNodeId);

        /// <summary>
        /// Called when client calls the RemoveSubscribedDataSet method.
        /// </summary>
        StatusCode RemoveSubscribedDataSet(RequestContext context, SubscribedDataSetFolderModel model, NodeId SubscribedDataSetNodeId);
    }
    #endregion
}
