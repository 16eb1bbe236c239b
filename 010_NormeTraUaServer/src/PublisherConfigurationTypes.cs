using System;
using System.Threading;
using System.Threading.Tasks;

using NormeTra.UaBase;
using NormeTra.UaServer;

namespace NormeTra.UaServer
{
    /// <summary>
    /// Defines the asynchronous methods of the PubSubStatusType Object.
    /// </summary>
    public interface IPubSubStatusAsyncMethods
    {
        /// <summary>
        /// Called when client calls the Disable method.
        /// </summary>
        Task<StatusCode> DisableAsync(RequestContext context, PubSubStatusModel model, CancellationToken cancellationToken);

        /// <summary>
        /// Called when client calls the Enable method.
        /// </summary>
        Task<StatusCode> EnableAsync(RequestContext context, PubSubStatusModel model, CancellationToken cancellationToken);
    }

    /// <summary>
    /// Defines the methods of the PubSubStatusType Object.
    /// </summary>
    public interface IPubSubStatusMethods
    {
        /// <summary>
        /// Called when client calls the Disable method.
        /// </summary>
        StatusCode Disable(RequestContext context, PubSubStatusModel model);

        /// <summary>
        /// Called when client calls the Enable method.
        /// </summary>
        StatusCode Enable(RequestContext context, PubSubStatusModel model);
    }
}
