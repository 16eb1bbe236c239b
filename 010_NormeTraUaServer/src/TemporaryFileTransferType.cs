#region Using Directives

using System;
using NormeTra.UaBase;
using NormeTra.UaServer;
using System.Threading;
using System.Threading.Tasks;

#endregion

namespace NormeTra.UaServer
{
    #region ITemporaryFileTransferAsyncMethods Interface
    /// <summary>
    /// Defines the asynchronous methods of the TemporaryFileTransferType Object.
    /// </summary>
    public interface ITemporaryFileTransferAsyncMethods
    {
        /// <summary>
        /// Called when client calls the CloseAndCommit method.
        /// </summary>
        Task<TemporaryFileTransferModel.CloseAndCommitAsyncResult> CloseAndCommitAsync(RequestContext context, TemporaryFileTransferModel model, uint FileHandle, CancellationToken cancellationToken);

        /// <summary>
        /// Called when client calls the GenerateFileForRead method.
        /// </summary>
        Task<TemporaryFileTransferModel.GenerateFileForReadAsyncResult> GenerateFileForReadAsync(RequestContext context, TemporaryFileTransferModel model, Variant GenerateOptions, CancellationToken cancellationToken);

        /// <summary>
        /// Called when client calls the GenerateFileForWrite method.
        /// </summary>
        Task<TemporaryFileTransferModel.GenerateFileForWriteAsyncResult> GenerateFileForWriteAsync(RequestContext context, TemporaryFileTransferModel model, Variant GenerateOptions, CancellationToken cancellationToken);
    }
    #endregion

    #region ITemporaryFileTransferMethods Interface
    /// <summary>
    /// Defines the methods of the TemporaryFileTransferType Object.
    /// </summary>
    public interface ITemporaryFileTransferMethods
    {
        /// <summary>
        /// Called when client calls the CloseAndCommit method.
        /// </summary>
        /// <param name="context">The context.</param>
        /// <param name="model">The model.</param>
        /// <param name="FileHandle"></param>
        /// <param name="CompletionStateMachine"></param>
        StatusCode CloseAndCommit(RequestContext context, TemporaryFileTransferModel model, uint FileHandle, out NodeId CompletionStateMachine);

        /// <summary>
        /// Called when client calls the GenerateFileForRead method.
        /// </summary>
        /// <param name="context">The context.</param>
        /// <param name="model">The model.</param>
        /// <param name="GenerateOptions"></param>
        /// <param name="FileNodeId"></param>
        /// <param name="FileHandle"></param>
        /// <param name="CompletionStateMachine"></param>
        StatusCode GenerateFileForRead(RequestContext context, TemporaryFileTransferModel model, Variant GenerateOptions, out NodeId FileNodeId, out uint FileHandle, out NodeId CompletionStateMachine);

        /// <summary>
        /// Called when client calls the GenerateFileForWrite method.
        /// </summary>
        /// <param name="context">The context.</param>
        /// <param name="model">The model.</param>
        /// <param name="GenerateOptions"></param>
        /// <param name="FileNodeId"></param>
        /// <param name="FileHandle"></param>
        StatusCode GenerateFileForWrite(RequestContext context, TemporaryFileTransferModel model, Variant GenerateOptions, out NodeId FileNodeId, out uint FileHandle);
    }
    #endregion
}
