#region Using Directives

using System;
using System.Threading;
using System.Threading.Tasks;
using NormeTra.UaBase;
using NormeTra.UaServer;

#endregion

namespace NormeTra.UaServer
{
    /// <summary>
    /// Defines the asynchronous methods of the PubSubKeyServiceType Object.
    /// </summary>
    public interface IPubSubKeyServiceAsyncMethods
    {
        #region Methods
        /// <summary>
        /// Called when client calls the GetSecurityGroup method.
        /// </summary>
        Task<PubSubKeyServiceModel.GetSecurityGroupAsyncResult> GetSecurityGroupAsync(RequestContext context, PubSubKeyServiceModel model, string SecurityGroupId, CancellationToken cancellationToken);

        /// <summary>
        /// Called when client calls the GetSecurityKeys method.
        /// </summary>
        Task<PubSubKeyServiceModel.GetSecurityKeysAsyncResult> GetSecurityKeysAsync(RequestContext context, PubSubKeyServiceModel model, string SecurityGroupId, uint StartingTokenId, uint RequestedKeyCount, CancellationToken cancellationToken);
        #endregion
    }

    /// <summary>
    /// Defines the methods of the PubSubKeyServiceType Object.
    /// </summary>
    public interface IPubSubKeyServiceMethods
    {
        #region Methods
        /// <summary>
        /// Called when client calls the GetSecurityGroup method.
        /// </summary>
        /// <param name="context">The context.</param>
        /// <param name="model">The model.</param>
        /// <param name="SecurityGroupId"></param>
        /// <param name="SecurityGroupNodeId"></param>
        StatusCode GetSecurityGroup(RequestContext context, PubSubKeyServiceModel model, string SecurityGroupId, out NodeId SecurityGroupNodeId);

        /// <summary>
        /// Called when client calls the GetSecurityKeys method.
        /// </summary>
        /// <param name="context">The context.</param>
        /// <param name="model">The model.</param>
        /// <param name="SecurityGroupId"></param>
        /// <param name="StartingTokenId"></param>
        /// <param name="RequestedKeyCount"></param>
        /// <param name="SecurityPolicyUri"></param>
        /// <param name="FirstTokenId"></param>
        /// <param name="Keys"></param>
        /// <param name="TimeToNextKey"></param>
        /// <param name="KeyLifetime"></param>
        StatusCode GetSecurityKeys(RequestContext context, PubSubKeyServiceModel model, string SecurityGroupId, uint StartingTokenId, uint RequestedKeyCount,
            out string SecurityPolicyUri, out uint FirstTokenId, out byte[][] Keys, out double TimeToNextKey, out double KeyLifetime);
        #endregion
    }
}
