#region Using Directives

using System;
using NormeTra.UaBase;
using NormeTra.UaServer;
using System.Threading;
using System.Threading.Tasks;

#endregion

namespace NormeTra.UaServer
{
    #region ISecurityGroupAsyncMethods Interface
    /// <summary>
    /// Defines the asynchronous methods of the SecurityGroupType Object.
    /// </summary>
    public interface ISecurityGroupAsyncMethods
    {
        #region Methods
        /// <summary>
        /// Invokes the ForceKeyRotation method.
        /// </summary>
        /// <param name="context">The context of the current operation.</param>
        /// <param name="model">The model.</param>
        /// <param name="cancellationToken">The cancellation token.</param>
        Task<StatusCode> ForceKeyRotationAsync(RequestContext context, SecurityGroupModel model, CancellationToken cancellationToken);

        /// <summary>
        /// Invokes the InvalidateKeys method.
        /// </summary>
        /// <param name="context">The context of the current operation.</param>
        /// <param name="model">The model.</param>
        /// <param name="cancellationToken">The cancellation token.</param>
        Task<StatusCode> InvalidateKeysAsync(RequestContext context, SecurityGroupModel model, CancellationToken cancellationToken);
        #endregion
    }
    #endregion

    #region ISecurityGroupFolderAsyncMethods Interface
    /// <summary>
    /// Defines the asynchronous methods of the SecurityGroupFolderType Object.
    /// </summary>
    public interface ISecurityGroupFolderAsyncMethods
    {
        #region Methods
        /// <summary>
        /// Invokes the AddSecurityGroup method.
        /// </summary>
        Task<SecurityGroupFolderModel.AddSecurityGroupAsyncResult> AddSecurityGroupAsync(RequestContext context, SecurityGroupFolderModel model, string SecurityGroupName, double KeyLifetime, string SecurityPolicyUri, uint MaxFutureKeyCount, uint MaxPastKeyCount, CancellationToken cancellationToken);

        /// <summary>
        /// Invokes the AddSecurityGroupFolder method.
        /// </summary>
        Task<SecurityGroupFolderModel.AddSecurityGroupFolderAsyncResult> AddSecurityGroupFolderAsync(RequestContext context, SecurityGroupFolderModel model, string Name, CancellationToken cancellationToken);

        /// <summary>
        /// Invokes the RemoveSecurityGroup method.
        /// </summary>
        Task<StatusCode> RemoveSecurityGroupAsync(RequestContext context, SecurityGroupFolderModel model, NodeId SecurityGroupNodeId, CancellationToken cancellationToken);

        /// <summary>
        /// Invokes the RemoveSecurityGroupFolder method.
        /// </summary>
        Task<StatusCode> RemoveSecurityGroupFolderAsync(RequestContext context, SecurityGroupFolderModel model, NodeId SecurityGroupFolderNodeId, CancellationToken cancellationToken);
        #endregion
    }
    #endregion
}
