#region Using Directives

using System;
using System.Threading;
using System.Threading.Tasks;

using NormeTra.UaBase;
using NormeTra.UaServer;

#endregion

namespace NormeTra.UaServer
{
    #region IPublishSubscribeAsyncMethods Interface
    /// <summary>
    /// Defines the asynchronous methods of the PublishSubscribeType Object.
    /// </summary>
    public interface IPublishSubscribeAsyncMethods : IPubSubKeyServiceAsyncMethods
    {
        /// <summary>
        /// Called when client calls the AddConnection method.
        /// </summary>
        Task<PublishSubscribeModel.AddConnectionAsyncResult> AddConnectionAsync(RequestContext context, PublishSubscribeModel model, PubSubConnectionDataType Configuration, CancellationToken cancellationToken);

        /// <summary>
        /// Called when client calls the RemoveConnection method.
        /// </summary>
        Task<StatusCode> RemoveConnectionAsync(RequestContext context, PublishSubscribeModel model, NodeId ConnectionId, CancellationToken cancellationToken);

        /// <summary>
        /// Called when client calls the SetSecurityKeys method.
        /// </summary>
        Task<StatusCode> SetSecurityKeysAsync(RequestContext context, PublishSubscribeModel model, string SecurityGroupId, string SecurityPolicyUri, uint CurrentTokenId, byte[] CurrentKey, byte[][] FutureKeys, double TimeToNextKey, double KeyLifetime, CancellationToken cancellationToken);
    }
    #endregion

    #region IPublishSubscribeMethods Interface
    /// <summary>
    /// Defines the methods of the PublishSubscribeType Object.
    /// </summary>
    public interface IPublishSubscribeMethods : IPubSubKeyServiceMethods
    {
        /// <summary>
        /// Called when client calls the AddConnection method.
        /// </summary>
        StatusCode AddConnection(RequestContext context, PublishSubscribeModel model, PubSubConnectionDataType Configuration, out NodeId ConnectionId);

        /// <summary>
        /// Called when client calls the RemoveConnection method.
        /// </summary>
        StatusCode RemoveConnection(RequestContext context, PublishSubscribeModel model, NodeId ConnectionId);

        /// <summary>
        /// Called when client calls the SetSecurityKeys method.
        /// </summary>
        StatusCode SetSecurityKeys(RequestContext context, PublishSubscribeModel model, string SecurityGroupId, string SecurityPolicyUri, uint CurrentTokenId, byte[] CurrentKey, byte[][] FutureKeys, double TimeToNextKey, double KeyLifetime);
    }
    #endregion
}
