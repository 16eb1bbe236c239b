#region Using Directives

using System;
using System.Threading;
using System.Threading.Tasks;

using NormeTra.UaBase;
using NormeTra.UaServer;

#endregion

namespace NormeTra.UaServer
{
    #region IRoleAsyncMethods Interface
    /// <summary>
    /// Defines the asynchronous methods of the RoleType Object.
    /// </summary>
    public interface IRoleAsyncMethods
    {
        /// <summary>
        /// Called when client calls the AddApplication method.
        /// </summary>
        Task<StatusCode> AddApplicationAsync(RequestContext context, RoleModel model, string ApplicationUri, CancellationToken cancellationToken);

        /// <summary>
        /// Called when client calls the AddEndpoint method.
        /// </summary>
        Task<StatusCode> AddEndpointAsync(RequestContext context, RoleModel model, EndpointType Endpoint, CancellationToken cancellationToken);

        /// <summary>
        /// Called when client calls the AddIdentity method.
        /// </summary>
        Task<StatusCode> AddIdentityAsync(RequestContext context, RoleModel model, IdentityMappingRuleType Rule, CancellationToken cancellationToken);

        /// <summary>
        /// Called when client calls the RemoveApplication method.
        /// </summary>
        Task<StatusCode> RemoveApplicationAsync(RequestContext context, RoleModel model, string ApplicationUri, CancellationToken cancellationToken);

        /// <summary>
        /// Called when client calls the RemoveEndpoint method.
        /// </summary>
        Task<StatusCode> RemoveEndpointAsync(RequestContext context, RoleModel model, EndpointType Endpoint, CancellationToken cancellationToken);

        /// <summary>
        /// Called when client calls the RemoveIdentity method.
        /// </summary>
        Task<StatusCode> RemoveIdentityAsync(RequestContext context, RoleModel model, IdentityMappingRuleType Rule, CancellationToken cancellationToken);
    }
    #endregion

    #region IRoleMethods Interface
    /// <summary>
    /// Defines the methods of the RoleType Object.
    /// </summary>
    public interface IRoleMethods
    {
        /// <summary>
        /// Called when client calls the AddApplication method.
        /// </summary>
        StatusCode AddApplication(RequestContext context, RoleModel model, string ApplicationUri);

        /// <summary>
        /// Called when client calls the AddEndpoint method.
        /// </summary>
        StatusCode AddEndpoint(RequestContext context, RoleModel model, EndpointType Endpoint);

        /// <summary>
        /// Called when client calls the AddIdentity method.
        /// </summary>
        StatusCode AddIdentity(RequestContext context, RoleModel model, IdentityMappingRuleType Rule);

        /// <summary>
        /// Called when client calls the RemoveApplication method.
        /// </summary>
        StatusCode RemoveApplication(RequestContext context, RoleModel model, string ApplicationUri);

        /// <summary>
        /// Called when client calls the RemoveEndpoint method.
        /// </summary>
        StatusCode RemoveEndpoint(RequestContext context, RoleModel model, EndpointType Endpoint);

        /// <summary>
        /// Called when client calls the RemoveIdentity method.
        /// </summary>
        StatusCode RemoveIdentity(RequestContext context, RoleModel model, IdentityMappingRuleType Rule);
    }
    #endregion

    #region IRoleSetAsyncMethods Interface
    /// <summary>
    /// Defines the asynchronous methods of the RoleSetType Object.
    /// </summary>
    public interface IRoleSetAsyncMethods
    {
        /// <summary>
        /// Called when client calls the AddRole method.
        /// </summary>
        Task<RoleSetModel.AddRoleAsyncResult> AddRoleAsync(RequestContext context, RoleSetModel model, string RoleName, string NamespaceUri, CancellationToken cancellationToken);

        /// <summary>
        /// Called when client calls the RemoveRole method.
        /// </summary>
        Task<StatusCode> RemoveRoleAsync(RequestContext context, RoleSetModel model, NodeId RoleNodeId, CancellationToken cancellationToken);
    }
    #endregion

    #region IRoleSetMethods Interface
    /// <summary>
    /// Defines the methods of the RoleSetType Object.
    /// </summary>
    public interface IRoleSetMethods
    {
        /// <summary>
        /// Called when client calls the AddRole method.
        /// </summary>
        StatusCode AddRole(RequestContext context, RoleSetModel model, string RoleName, string NamespaceUri, out NodeId RoleNodeId);

        /// <summary>
        /// Called when client calls the RemoveRole method.
        /// </summary>
        StatusCode RemoveRole(RequestContext context, RoleSetModel model, NodeId RoleNodeId);
    }
    #endregion
}
