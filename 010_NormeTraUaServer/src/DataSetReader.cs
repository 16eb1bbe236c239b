#region Using Directives

using System;
using System.Threading;
using System.Threading.Tasks;
using NormeTra.UaBase;
using NormeTra.UaServer;

#endregion

namespace NormeTra.UaServer
{
    #region IReaderGroupAsyncMethods Interface
    /// <summary>
    /// Defines the asynchronous methods of the ReaderGroupType Object.
    /// </summary>
    public interface IReaderGroupAsyncMethods
    {
        /// <summary>
        /// Called when client calls the AddDataSetReader method.
        /// </summary>
        Task<ReaderGroupModel.AddDataSetReaderAsyncResult> AddDataSetReaderAsync(RequestContext context, ReaderGroupModel model, DataSetReaderDataType Configuration, CancellationToken cancellationToken);

        /// <summary>
        /// Called when client calls the RemoveDataSetReader method.
        /// </summary>
        Task<StatusCode> RemoveDataSetReaderAsync(RequestContext context, ReaderGroupModel model, NodeId DataSetReaderNodeId, CancellationToken cancellationToken);
    }
    #endregion

    #region IReaderGroupMethods Interface
    /// <summary>
    /// Defines the methods of the ReaderGroupType Object.
    /// </summary>
    public interface IReaderGroupMethods
    {
        /// <summary>
        /// Called when client calls the AddDataSetReader method.
        /// </summary>
        StatusCode AddDataSetReader(RequestContext context, ReaderGroupModel model, DataSetReaderDataType Configuration, out NodeId DataSetReaderNodeId);

        /// <summary>
        /// Called when client calls the RemoveDataSetReader method.
        /// </summary>
        StatusCode RemoveDataSetReader(RequestContext context, ReaderGroupModel model, NodeId DataSetReaderNodeId);
    }
    #endregion

    #region ITargetVariablesAsyncMethods Interface
    /// <summary>
    /// Defines the asynchronous methods of the TargetVariablesType Object.
    /// </summary>
    public interface ITargetVariablesAsyncMethods
    {
        /// <summary>
        /// Called when client calls the AddTargetVariables method.
        /// </summary>
        Task<TargetVariablesModel.AddTargetVariablesAsyncResult> AddTargetVariablesAsync(RequestContext context, TargetVariablesModel model, ConfigurationVersionDataType ConfigurationVersion, FieldTargetDataType[] TargetVariablesToAdd, CancellationToken cancellationToken);

        /// <summary>
        /// Called when client calls the RemoveTargetVariables method.
        /// </summary>
        Task<TargetVariablesModel.RemoveTargetVariablesAsyncResult> RemoveTargetVariablesAsync(RequestContext context, TargetVariablesModel model, ConfigurationVersionDataType ConfigurationVersion, uint[] TargetsToRemove, CancellationToken cancellationToken);
    }
    #endregion

    #region ITargetVariablesMethods Interface
    /// <summary>
    /// Defines the methods of the TargetVariablesType Object.
    /// </summary>
    public interface ITargetVariablesMethods
    {
        /// <summary>
        /// Called when client calls the AddTargetVariables method.
        /// </summary>
        StatusCode AddTargetVariables(RequestContext context, TargetVariablesModel model, ConfigurationVersionDataType ConfigurationVersion, FieldTargetDataType[] TargetVariablesToAdd, out StatusCode[] AddResults);

        /// <summary>
        /// Called when client calls the RemoveTargetVariables method.
        /// </summary>
        StatusCode RemoveTargetVariables(RequestContext context, TargetVariablesModel model, ConfigurationVersionDataType ConfigurationVersion, uint[] TargetsToRemove, out StatusCode[] RemoveResults);
    }
    #endregion
}
