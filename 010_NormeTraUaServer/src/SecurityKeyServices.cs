#region Using Directives

using System;
using NormeTra.UaBase;
using NormeTra.UaServer;

#endregion

namespace NormeTra.UaServer
{
    #region ISecurityGroupFolderMethods Interface
    /// <summary>
    /// Defines the methods of the SecurityGroupFolderType Object.
    /// </summary>
    public interface ISecurityGroupFolderMethods
    {
        #region Methods
        /// <summary>
        /// Called when client calls the method.
        /// </summary>
        /// <param name="context">The context.</param>
        /// <param name="model">The model.</param>
        /// <param name="SecurityGroupName"></param>
        /// <param name="KeyLifetime"></param>
        /// <param name="SecurityPolicyUri"></param>
        /// <param name="MaxFutureKeyCount"></param>
        /// <param name="MaxPastKeyCount"></param>
        /// <param name="SecurityGroupId"></param>
        /// <param name="SecurityGroupNodeId"></param>
        StatusCode AddSecurityGroup(RequestContext context, SecurityGroupFolderModel model, string SecurityGroupName, double KeyLifetime, string SecurityPolicyUri, uint MaxFutureKeyCount, uint MaxPastKeyCount, out string SecurityGroupId, out NodeId SecurityGroupNodeId);

        /// <summary>
        /// Called when client calls the method.
        /// </summary>
        /// <param name="context">The context.</param>
        /// <param name="model">The model.</param>
        /// <param name="Name"></param>
        /// <param name="SecurityGroupFolderNodeId"></param>
        StatusCode AddSecurityGroupFolder(RequestContext context, SecurityGroupFolderModel model, string Name, out NodeId SecurityGroupFolderNodeId);

        /// <summary>
        /// Called when client calls the method.
        /// </summary>
        /// <param name="context">The context.</param>
        /// <param name="model">The model.</param>
        /// <param name="SecurityGroupNodeId"></param>
        StatusCode RemoveSecurityGroup(RequestContext context, SecurityGroupFolderModel model, NodeId SecurityGroupNodeId);

        /// <summary>
        /// Called when client calls the method.
        /// </summary>
        /// <param name="context">The context.</param>
        /// <param name="model">The model.</param>
        /// <param name="SecurityGroupFolderNodeId"></param>
        StatusCode RemoveSecurityGroupFolder(RequestContext context, SecurityGroupFolderModel model, NodeId SecurityGroupFolderNodeId);
        #endregion
    }
    #endregion

    #region ISecurityGroupMethods Interface
    /// <summary>
    /// Defines the methods of the SecurityGroupType Object.
    /// </summary>
    public interface ISecurityGroupMethods
    {
        #region Methods
        /// <summary>
        /// Called when client calls the method.
        /// </summary>
        /// <param name="context">The context.</param>
        /// <param name="model">The model.</param>
        StatusCode ForceKeyRotation(RequestContext context, SecurityGroupModel model);

        /// <summary>
        /// Called when client calls the method.
        /// </summary>
        /// <param name="context">The context.</param>
        /// <param name="model">The model.</param>
        StatusCode InvalidateKeys(RequestContext context, SecurityGroupModel model);
        #endregion
    }
    #endregion
}
