#region Using Directives

using System;
using System.Threading;
using System.Threading.Tasks;

using NormeTra.UaBase;
using NormeTra.UaServer;

#endregion

namespace NormeTra.UaServer
{
    #region IShelvedStateMachineAsyncMethods Interface
    /// <summary>
    /// Defines the asynchronous methods of the ShelvedStateMachineType Object.
    /// </summary>
    public interface IShelvedStateMachineAsyncMethods
    {
        /// <summary>
        /// Called when client calls the OneShotShelve method.
        /// </summary>
        Task<StatusCode> OneShotShelveAsync(RequestContext context, ShelvedStateMachineModel model, CancellationToken cancellationToken);

        /// <summary>
        /// Called when client calls the OneShotShelve2 method.
        /// </summary>
        Task<StatusCode> OneShotShelve2Async(RequestContext context, ShelvedStateMachineModel model, LocalizedText Comment, CancellationToken cancellationToken);

        /// <summary>
        /// Called when client calls the TimedShelve method.
        /// </summary>
        Task<StatusCode> TimedShelveAsync(RequestContext context, ShelvedStateMachineModel model, double ShelvingTime, CancellationToken cancellationToken);

        /// <summary>
        /// Called when client calls the TimedShelve2 method.
        /// </summary>
        Task<StatusCode> TimedShelve2Async(RequestContext context, ShelvedStateMachineModel model, double ShelvingTime, LocalizedText Comment, CancellationToken cancellationToken);

        /// <summary>
        /// Called when client calls the Unshelve method.
        /// </summary>
        Task<StatusCode> UnshelveAsync(RequestContext context, ShelvedStateMachineModel model, CancellationToken cancellationToken);

        /// <summary>
        /// Called when client calls the Unshelve2 method.
        /// </summary>
        Task<StatusCode> Unshelve2Async(RequestContext context, ShelvedStateMachineModel model, LocalizedText Comment, CancellationToken cancellationToken);
    }
    #endregion

    #region IShelvedStateMachineMethods Interface
    /// <summary>
    /// Defines the methods of the ShelvedStateMachineType Object.
    /// </summary>
    public interface IShelvedStateMachineMethods
    {
        /// <summary>
        /// Called when client calls the OneShotShelve method.
        /// </summary>
        StatusCode OneShotShelve(RequestContext context, ShelvedStateMachineModel model);

        /// <summary>
        /// Called when client calls the OneShotShelve2 method.
        /// </summary>
        StatusCode OneShotShelve2(RequestContext context, ShelvedStateMachineModel model, LocalizedText Comment);

        /// <summary>
        /// Called when client calls the TimedShelve method.
        /// </summary>
        StatusCode TimedShelve(RequestContext context, ShelvedStateMachineModel model, double ShelvingTime);

        /// <summary>
        /// Called when client calls the TimedShelve2 method.
        /// </summary>
        StatusCode TimedShelve2(RequestContext context, ShelvedStateMachineModel model, double ShelvingTime, LocalizedText Comment);

        /// <summary>
        /// Called when client calls the Unshelve method.
        /// </summary>
        StatusCode Unshelve(RequestContext context, ShelvedStateMachineModel model);

        /// <summary>
        /// Called when client calls the Unshelve2 method.
        /// </summary>
        StatusCode Unshelve2(RequestContext context, ShelvedStateMachineModel model, LocalizedText Comment);
    }
    #endregion
}
