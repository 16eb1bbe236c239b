using System;
using System.Collections.Generic;
using System.Threading;
using System.Threading.Tasks;

using NormeTra.UaBase;
using NormeTra.UaServer;

namespace NormeTra.UaServer
{
    /// <summary>
    /// Session lifecycle events, in the order a session goes through them: created, activated after
    /// its user identity is validated, then closing. ImpersonateUser fires when a user token is
    /// changed through impersonation, and IdentityValidationCompleted fires after user identity
    /// validation. GetSessions takes the request context, so what it returns can depend on the
    /// caller.
    /// </summary>
    public interface ISessionManager
    {
        /// <summary>
        /// Occurs when new session is created.
        /// </summary>
        event SessionEventHandler SessionCreated;

        /// <summary>
        /// Occurs after user identity has been validated.
        /// </summary>
        event SessionEventHandler SessionActivated;

        /// <summary>
        /// Occurs when session is about to be closed.
        /// </summary>
        event SessionEventHandler SessionClosing;

        /// <summary>
        /// Occurs when a user token is changed through impersonation.
        /// </summary>
        event ImpersonateEventHandler ImpersonateUser;

        /// <summary>
        /// Occurs after user identity has been validated.
        /// </summary>
        event IdentityValidationCompletedEventHandler IdentityValidationCompleted;

        /// <summary>
        /// Gets the sessions.
        /// </summary>
        /// <param name="context">The context of the current operation.</param>
        List<Session> GetSessions(RequestContext context);
    }

    /// <summary>
    /// Defines the asynchronous methods of the ServerType Object.
    /// </summary>
    public interface IServerAsyncMethods
    {
        /// <summary>
        /// Called when client calls the GetMonitoredItems method.
        /// </summary>
        Task<ServerModel.GetMonitoredItemsAsyncResult> GetMonitoredItemsAsync(RequestContext context, ServerModel model, uint SubscriptionId, CancellationToken cancellationToken);

        /// <summary>
        /// Called when client calls the RequestServerStateChange method.
        /// </summary>
        Task<StatusCode> RequestServerStateChangeAsync(RequestContext context, ServerModel model, ServerState State, DateTime EstimatedReturnTime, uint SecondsTillShutdown, LocalizedText Reason, bool Restart, CancellationToken cancellationToken);

        /// <summary>
        /// Called when client calls the ResendData method.
        /// </summary>
        Task<StatusCode> ResendDataAsync(RequestContext context, ServerModel model, uint SubscriptionId, CancellationToken cancellationToken);

        /// <summary>
        /// Called when client calls the SetSubscriptionDurable method.
        /// </summary>
        Task<ServerModel.SetSubscriptionDurableAsyncResult> SetSubscriptionDurableAsync(RequestContext context, ServerModel model, uint SubscriptionId, uint LifetimeInHours, CancellationToken cancellationToken);
    }

    /// <summary>
    /// Defines the methods of the ServerType Object.
    /// </summary>
    public interface IServerMethods
    {
        /// <summary>
        /// Called when client calls the GetMonitoredItems method.
        /// </summary>
        StatusCode GetMonitoredItems(RequestContext context, ServerModel model, uint SubscriptionId, out uint[] ServerHandles, out uint[] ClientHandles);

        /// <summary>
        /// Called when client calls the RequestServerStateChange method.
        /// </summary>
        StatusCode RequestServerStateChange(RequestContext context, ServerModel model, ServerState State, DateTime EstimatedReturnTime, uint SecondsTillShutdown, LocalizedText Reason, bool Restart);

        /// <summary>
        /// Called when client calls the ResendData method.
        /// </summary>
        StatusCode ResendData(RequestContext context, ServerModel model, uint SubscriptionId);

        /// <summary>
        /// Called when client calls the SetSubscriptionDurable method.
        /// </summary>
        StatusCode SetSubscriptionDurable(RequestContext context, ServerModel model, uint SubscriptionId, uint LifetimeInHours, out uint RevisedLifetimeInHours);
    }
}
