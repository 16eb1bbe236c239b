#region Using Directives

using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;

using NormeTra.UaBase;
using NormeTra.UaSchema;
using NormeTra.UaServer.UserManagement;

#endregion

namespace NormeTra.UaServer
{
    /// <summary>
    /// Manages the secure channel and sessions supported by the server.
    /// </summary>
    public partial class ServerManager : SessionServerBase, IServerMethods, IServerConfigurationMethods, Model.ITraceObjectMethods
    {
        #region Constructors

        /// <summary>
        /// Initializes the object.
        /// </summary>
        public ServerManager()
        {
        }

        /// <summary>
        /// Initializes the static role permission collections.
        /// </summary>
        static ServerManager()
        {
            // Key credential nodes: SecurityAdmin may read, write and call, and Anonymous may only
            // browse and read.
            s_keyCredentialRolePermissions = new RolePermissionTypeCollection()
            {
                new RolePermissionType { RoleId = ObjectIds.WellKnownRole_SecurityAdmin, Permissions = PermissionTypeDataType.Browse | PermissionTypeDataType.ReadRolePermissions | PermissionTypeDataType.Read | PermissionTypeDataType.Write | PermissionTypeDataType.Call },
                new RolePermissionType { RoleId = ObjectIds.WellKnownRole_Anonymous, Permissions = PermissionTypeDataType.Browse | PermissionTypeDataType.Read }
            };
            // Security key server nodes: SecurityAdmin may browse and read but not call. Only
            // SecurityKeyServerAdmin may call, and Anonymous may browse and read.
            s_sksAdminRolePermissions = new RolePermissionTypeCollection()
            {
                new RolePermissionType { RoleId = ObjectIds.WellKnownRole_SecurityAdmin, Permissions = PermissionTypeDataType.Browse | PermissionTypeDataType.ReadRolePermissions | PermissionTypeDataType.Read },
                new RolePermissionType { RoleId = ObjectIds.WellKnownRole_SecurityKeyServerAdmin, Permissions = PermissionTypeDataType.Browse | PermissionTypeDataType.Read | PermissionTypeDataType.Call },
                new RolePermissionType { RoleId = ObjectIds.WellKnownRole_Anonymous, Permissions = PermissionTypeDataType.Browse | PermissionTypeDataType.Read }
            };
        }

        #endregion

        #region ActivateSessionAsyncRequestData Class

        /// <summary>
        /// Stores the data associated with an ActivateSession async service request.
        /// </summary>
        private class ActivateSessionAsyncRequestData : AsyncRequestData
        {
            public ActivateSessionRequest Request { get; set; }
            public StatusCodeCollection Results { get; set; }
            public byte[] ServerNonce { get; set; }
            public DiagnosticInfoCollection DiagnosticInfos { get; set; }
        }
        #endregion

        #region CloseSessionAsyncRequestData Class

        /// <summary>
        /// Stores the data associated with a CloseSession async service request.
        /// </summary>
        private class CloseSessionAsyncRequestData
        {
            public RequestContext Context { get; set; }
            public Session Session { get; set; }
            public bool DeleteSubscriptions { get; set; }
        }
        #endregion

        #region BrowseAsyncRequestData Class

        /// <summary>
        /// Stores the data associated with an async Browse service request.
        /// </summary>
        private class BrowseAsyncRequestData : AsyncRequestData
        {
            public BrowseRequest Request { get; set; }
            public BrowseResultCollection Results { get; set; }
            public DiagnosticInfoCollection DiagnosticInfos { get; set; }
            public int ContinuationPointCount { get; set; }
        }
        #endregion

        #region BrowseNextAsyncRequestData Class

        /// <summary>
        /// Stores the data associated with an async BrowseNext service request.
        /// </summary>
        private class BrowseNextAsyncRequestData : AsyncRequestData
        {
            public BrowseNextRequest Request { get; set; }
            public List<ContinuationPoint> ContinuationPoints { get; set; }
            public BrowseResultCollection Results { get; set; }
            public DiagnosticInfoCollection DiagnosticInfos { get; set; }
            public int ContinuationPointCount { get; set; }
        }
        #endregion

        #region TranslateAsyncRequestData Class

        /// <summary>
        /// Stores the data associated with an async TranslateBrowsePathsToNodeIds service request.
        /// </summary>
        private class TranslateAsyncRequestData : AsyncRequestData
        {
            public TranslateBrowsePathsToNodeIdsRequest Request { get; set; }
            public BrowsePathResultCollection Results { get; set; }
            public DiagnosticInfoCollection DiagnosticInfos { get; set; }
        }
        #endregion

        #region AsyncRequestData Class

        /// <summary>
        /// Stores the data associated with an async service request.
        /// </summary>
        private abstract class AsyncRequestData
        {
            #region Public Properties

            public RequestContext Context { get; set; }
            public IEndpointIncomingRequest Incoming { get; set; }
            public int OperationCount { get; set; }

            /// <summary>
            /// Called when an operation completes.
            /// </summary>
            /// <returns>True if the last operation is complete.</returns>
            public bool OperationComplete()
            {
                // Counts down once per finished operation and reports completion at zero or below.
                // A count that starts at 0 completes on the first call, and extra calls keep
                // returning true.
                OperationCount--;

                if (OperationCount <= 0)
                {
                    return true;
                }

                return false;
            }
            #endregion
        }
        #endregion

        #region ReadAsyncRequestData Class

        /// <summary>
        /// Stores the data associated with an async Read service request.
        /// </summary>
        private class ReadAsyncRequestData : AsyncRequestData
        {
            public ReadRequest Request { get; set; }
            public DataValueCollection Results { get; set; }
            public DiagnosticInfoCollection DiagnosticInfos { get; set; }
        }
        #endregion

        #region WriteAsyncRequestData Class

        /// <summary>
        /// Stores the data associated with an async Write service request.
        /// </summary>
        private class WriteAsyncRequestData : AsyncRequestData
        {
            public WriteRequest Request { get; set; }
            public StatusCodeCollection Results { get; set; }
            public DiagnosticInfoCollection DiagnosticInfos { get; set; }
        }
        #endregion

        #region CallAsyncRequestData Class

        /// <summary>
        /// Stores the data associated with an async Call service request.
        /// </summary>
        private class CallAsyncRequestData : AsyncRequestData
        {
            public CallRequest Request { get; set; }
            public CallMethodResultCollection Results { get; set; }
            public DiagnosticInfoCollection DiagnosticInfos { get; set; }
        }
        #endregion

        #region HistoryReadAsyncRequestData Class

        /// <summary>
        /// Stores the data associated with an async HistoryRead service request.
        /// </summary>
        private class HistoryReadAsyncRequestData : AsyncRequestData
        {
            public HistoryReadRequest Request { get; set; }
            public HistoryReadResultCollection Results { get; set; }
            public DiagnosticInfoCollection DiagnosticInfos { get; set; }
        }
        #endregion

        #region HistoryUpdateAsyncRequestData Class

        /// <summary>
        /// Stores the data associated with an async HistoryUpdate service request.
        /// </summary>
        private class HistoryUpdateAsyncRequestData : AsyncRequestData
        {
            public HistoryUpdateRequest Request { get; set; }
            public HistoryUpdateResultCollection Results { get; set; }
            public DiagnosticInfoCollection DiagnosticInfos { get; set; }
        }
        #endregion
        #region CreateMonitoredItemsAsyncRequestData Class

        /// <summary>
        /// Stores the data associated with an async CreateMonitoredItems service request.
        /// </summary>
        private class CreateMonitoredItemsAsyncRequestData : AsyncRequestData
        {
            public CreateMonitoredItemsRequest Request { get; set; }
            public Subscription Subscription { get; set; }
            public MonitoredItemCreateResultCollection Results { get; set; }
            public DiagnosticInfoCollection DiagnosticInfos { get; set; }
        }
        #endregion

        #region Public Events

        /// <summary>
        /// Event arguments for the OnCreateEventMonitoredItem event.
        /// </summary>
        public class CreateEventMonitoredItemEventArgs : EventArgs
        {
            /// <summary>
            /// The node for which to create an event MonitoredItem.
            /// </summary>
            public NodeId NodeId => Request.ItemToMonitor.NodeId;

            /// <summary>
            /// The unique identifier assigned to the new MonitoredItem.
            /// </summary>
            public uint MonitoredItemId { get; set; }

            /// <summary>
            /// The request to create the MonitoredItem.
            /// </summary>
            public MonitoredItemCreateRequest Request { get; set; }

            /// <summary>
            /// The result created for the MonitoredItem.
            /// </summary>
            public EventMonitoringResult Result { get; set; }
        }

        #endregion

        #region ModifyMonitoredItemsAsyncRequestData Class

        /// <summary>
        /// Stores the data associated with an async ModifyMonitoredItems service request.
        /// </summary>
        private class ModifyMonitoredItemsAsyncRequestData : AsyncRequestData
        {
            public ModifyMonitoredItemsRequest Request { get; set; }
            public Subscription Subscription { get; set; }
            public MonitoredItemModifyResultCollection Results { get; set; }
            public DiagnosticInfoCollection DiagnosticInfos { get; set; }
        }
        #endregion

        #region Roles

        /// <summary>This is a helper Method to remove all role configuration methods. More than one can be of interest:
        /// Like removing methods, when role configuration is disabled on server level.</summary>
        private void RemoveRoleMethodsIfRequired(NodeId roleId, RoleType roleType)
        {
            // Without role configurations nothing is removed.
            if (RoleConfigurations == null)
            {
                return;
            }

            // Methods are kept only when online configuration is enabled at server level and this
            // role does not disable it. If either is off, they are removed.
            if (RoleConfigurations.EnableOnlineConfiguration && !roleType.DisableOnlineConfiguration)
            {
                return; // Keep the methods
            }

            RemoveRoleMethods(roleId);
        }

        /// <summary>This is a helper method to remove all methods for Role configuration from a Role node, if exists.</summary>
        private void RemoveRoleMethods(NodeId roleId)
        {
            // The six method names are matched as HasComponent children of the role node by browse
            // name.
            var methodNames = new List<string>();
            methodNames.Add("AddApplication");
            methodNames.Add("AddEndpoint");
            methodNames.Add("AddIdentity");
            methodNames.Add("RemoveApplication");
            methodNames.Add("RemoveEndpoint");
            methodNames.Add("RemoveIdentity");

            foreach (string methodName in methodNames)
            {
                BrowsePathResult result = new BrowsePathResult();

                InternalClient.Translate(
                    DefaultRequestContext,
                    roleId,
                    new RelativePath()
                    {
                        Elements = new RelativePathElementCollection()
                        {
                            new RelativePathElement { IsInverse = false, ReferenceTypeId = ReferenceTypeIds.HasComponent, TargetName = methodName}
                        }
                    },
                    0,
                    result);

                // Only the first target found by name is deleted. Methods that are missing are
                // skipped silently, so calling this again on the same role does nothing more.
                if (result.Targets.Count > 0)
                {
                    this.RootNodeManager.DeleteNode(DefaultRequestContext, (NodeId)result.Targets[0].TargetId, true);
                }
            }
        }

        /// <summary>
        /// Creates RoleModel. Can be overridden to override default RoleModel.
        /// </summary>
        public virtual RoleModel CreateRoleModel()
        {
            return new RoleModel();
        }

        /// <summary>
        /// Gets the role model and creates it if not created yet
        /// </summary>
        RoleModel GetRoleModel(NodeId roleId, RoleType roleType = null)
        {
            // An existing model keeps its RoleType once set. A later call with a different
            // roleType does not overwrite it.
            if (EffectiveRoleConfigurations.TryGetValue(roleId, out RoleModel existing))
            {
                // update role type if not set yet:
                if (existing.RoleType == null)
                {
                    existing.RoleType = roleType;
                }
                return existing;
            }
            RoleModel result = CreateRoleModel();
            // Ids are one-based and follow insertion order: the third role added gets Id 3. They
            // stay unique only while entries are never removed from EffectiveRoleConfigurations.
            result.Id = (uint)(EffectiveRoleConfigurations.Count + 1);
            result.ServerManager = this;
            result.RoleType = roleType;
            EffectiveRoleConfigurations.Add(roleId, result);
            return result;
        }

        private void LinkRoleModel(NodeId roleId, RoleModel roleModel)
        {
            // The role node values are written from the model only when LinkModelToNode returns
            // null. ApplicationsExclude and EndpointsExclude must have values here, because
            // reading Value on an empty nullable throws InvalidOperationException.
            if (this.RootNodeManager.LinkModelToNode(roleId, roleModel, null, null, 1000, false) == null)
            {
                // Initialize model:
                this.InternalClient.WriteValue(DefaultRequestContext, roleId, new QualifiedName("ApplicationsExclude"), new Variant(roleModel.ApplicationsExclude.Value));
                this.InternalClient.WriteValue(DefaultRequestContext, roleId, new QualifiedName("Applications"), new Variant((IEnumerable<string>)roleModel.Applications));
                this.InternalClient.WriteValue(DefaultRequestContext, roleId, new QualifiedName("EndpointsExclude"), new Variant(roleModel.EndpointsExclude.Value));
                this.InternalClient.WriteValue(DefaultRequestContext, roleId, new QualifiedName("Endpoints"), new Variant((IEnumerable<IEncodeable>)roleModel.Endpoints));
                this.InternalClient.WriteValue(DefaultRequestContext, roleId, new QualifiedName("Identities"), new Variant((IEnumerable<IEncodeable>)roleModel.Identities));
            }
        }

        /// <summary>
        /// Overridable admin permission set. A new collection is returned on each call so callers
        /// may extend it.
        /// </summary>
        protected internal virtual RolePermissionTypeCollection GetAdminRoleConfiguration()
        {
            return new RolePermissionTypeCollection
                {
                    new RolePermissionType { RoleId = ObjectIds.WellKnownRole_SecurityAdmin, Permissions = PermissionTypeDataType.Read | PermissionTypeDataType.Browse | PermissionTypeDataType.Write| PermissionTypeDataType.ReadRolePermissions | PermissionTypeDataType.Call }
                };
        }

        /// <summary>
        /// Sets Permissions for RoleSet (default).
        /// </summary>
        protected virtual void SetPermissionsForRoles()
        {
            var rolePermissions = GetAdminRoleConfiguration();

            // GetAdminRoleConfiguration returns a new collection on every call, so adding the
            // anonymous entry here leaves rolePermissions unchanged.
            var anonymousPermissions = GetAdminRoleConfiguration();
            anonymousPermissions.Add(new RolePermissionType { RoleId = ObjectIds.WellKnownRole_Anonymous, Permissions = PermissionTypeDataType.Browse });

            // Set Role Permissions for all Roles:
            ReferenceDescriptionCollection browseResults = InternalClient.Browse(DefaultRequestContext,
                (ViewHandle)null,
                new BrowseDescription()
                {
                    NodeId = ObjectIds.Server_ServerCapabilities_RoleSet,
                    ReferenceTypeId = ReferenceTypeIds.HierarchicalReferences,
                    IncludeSubtypes = true,
                    NodeClassMask = (uint)NodeClass.Object,
                    ResultMask = (uint)BrowseResultMask.All
                });
            foreach (ReferenceDescription browseResult in browseResults)
            {
                // Only roles outside namespace 0 are touched, and only those whose type definition
                // equals RoleType exactly. Subtypes of RoleType are not matched by this
                // comparison.
                if (((NodeId)browseResult.NodeId).NamespaceIndex != 0 && (NodeId)browseResult.TypeDefinition == ObjectTypeIds.RoleType)
                {
                    // Set the permissions to browse when role configuration is offered for this role:
                    BaseNodeManager nodeManager = RootNodeManager.FindNodeManager(browseResult.NodeId.NamespaceIndex) as BaseNodeManager;
                    // Roles served by a node manager that is not a BaseNodeManager keep their
                    // existing permissions and access restrictions.
                    if (nodeManager != null)
                    {
                        nodeManager.SetNodePermissions((NodeId)browseResult.NodeId, rolePermissions, true);
                        nodeManager.SetNodePermissions((NodeId)browseResult.NodeId, anonymousPermissions, false);
                        nodeManager.SetNodeAccessRestriction((NodeId)browseResult.NodeId, AccessRestrictionType.EncryptionRequired, true);
                        nodeManager.SetNodeAccessRestriction((NodeId)browseResult.NodeId, AccessRestrictionType.None, false);
                    }
                }
            }
        }

        /// <summary>
        /// Depending on the user identity provided, roles are not, partly or fully assigned to a session.
        /// If Role matches, sets <see cref="Session.EffectiveIdentity"/> accordingly and assigns role ids.
        /// </summary>
        public virtual uint[] EvaluateRoles(UserIdentityToken userToken, UserIdentity effectiveUserIdentity, Session session)
        {
            // The trace entry and the exit in the finally block are both guarded by the same flag,
            // so they appear in pairs.
            if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall)
            {
                TraceBase<TraceServerModuleInfo>.InterfaceCall("=> ServerManager.EvaluateRoles");
            }

            try
            {
                // Returns null rather than an empty array when no role configuration exists, so
                // callers can tell "no role model" from "no role matched".
                if (this.EffectiveRoleConfigurations == null)
                {
                    return null;
                }

                // A user who must change the password gets only the anonymous role id, whatever
                // else would match. GetRoleModel adds the anonymous entry to
                // EffectiveRoleConfigurations if it is not there yet.
                if (effectiveUserIdentity.MustChangePassword)
                {
                    // Even if not used, the anonymous role is assigned (tentative role) until the password is changed.
                    RoleModel anonymousRole = GetRoleModel(ObjectIds.WellKnownRole_Anonymous);
                    return new uint[] { anonymousRole.Id };
                }

                List<uint> result = new List<uint>();

                // Check for all roles if relevant criteria match. If multiple relevant criteria are found, all are taken into account.
                foreach (KeyValuePair<NodeId, RoleModel> role in this.EffectiveRoleConfigurations)
                {
                    // Identities can be null here, if the roles come from a custom configuration.
                    if (role.Value.Identities == null || role.Value.Identities.Length == 0)
                    {
                        // Roles without identity mapping rules are skipped unless
                        // CustomConfiguration is explicitly true; both null and false skip the
                        // role.
                        if (!role.Value.CustomConfiguration.HasValue)
                        {
                            continue;
                        }
                        if (!role.Value.CustomConfiguration.Value)
                        {
                            continue;
                        }
                    }

                    // A role is granted only when the application, endpoint and identity checks
                    // all pass. Null Identities skips the identity check; this is reachable only
                    // when CustomConfiguration is true. With CustomConfiguration true and an empty
                    // Identities array, IsIdentityConfigured has no rules to match and returns
                    // false, so the role is not granted.
                    if ((CanApplicationPass(role.Value, session) && CanEndpointPass(role.Value, session)) &&
                        (role.Value.Identities == null || IsIdentityConfigured(role.Value, userToken, effectiveUserIdentity, session)))
                    {
                        result.Add(role.Value.Id);
                        // A matching role whose RoleType has IgnorePermissions marks the identity
                        // as administrator. This method only ever sets the flag to true and never
                        // resets it.
                        if (role.Value.RoleType != null && role.Value.RoleType.IgnorePermissions)
                        {
                            effectiveUserIdentity.IsAdministrator = true;
                        }
                    }
                }

                // Set role ids with local ids of applicable roles for session
                return result.ToArray();
            }
            finally
            {
                if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall) { TraceBase<TraceServerModuleInfo>.InterfaceCall("<= ServerManager.EvaluateRoles"); }
            }
        }

        private static bool CanApplicationPass(RoleModel role, Session session)
        {
            bool excludeMode = (role.ApplicationsExclude.HasValue) && role.ApplicationsExclude.Value;

            // A null list passes only in exclude mode. In include mode a role with no Applications
            // configured never passes.
            if (role.Applications == null)
            {
                return excludeMode;
            }

            // Without message security the certificate application URI is not used, so the role
            // never passes here, even in exclude mode.
            if (session.Context.SecurityMode == MessageSecurityMode.None)
            {
                return false;
            }

            bool found = false;

            // URIs are compared with ordinal, case-sensitive string equality. An empty list
            // behaves like "not found": include mode rejects and exclude mode accepts.
            foreach (string appUri in role.Applications)
            {
                if (appUri == session.ClientCertificate.ApplicationUri)
                {
                    found = true;
                    break;
                }
            }

            // Exclude mode inverts the result: a listed application is rejected and every other
            // secured application is accepted.
            if (excludeMode)
            {
                return !found;
            }
            return found;
        }

        private static bool CanEndpointPass(RoleModel role, Session session)
        {
            bool excludeMode = role.EndpointsExclude.HasValue && role.EndpointsExclude.Value;

            // Same rule as for applications: a null list passes only in exclude mode.
            if (role.Endpoints == null)
            {
                return excludeMode;
            }

            bool found = false;

            foreach (NormeTra.UaBase.EndpointType endpoint in role.Endpoints)
            {
                // The endpoint URL must match exactly. Security mode Invalid, an empty security
                // policy URI and an empty transport profile URI each act as wildcards. For
                // example, an entry with only the URL set matches that URL under every mode and
                // policy.
                if (endpoint.EndpointUrl == session.Context.ChannelContext.EndpointDescription.EndpointUrl)
                {
                    if (endpoint.SecurityMode == MessageSecurityMode.Invalid ||
                        endpoint.SecurityMode == session.Context.SecurityMode)
                    {
                        if (string.IsNullOrEmpty(endpoint.SecurityPolicyUri) ||
                            endpoint.SecurityPolicyUri == session.Context.SecurityPolicyUri)
                        {
                            if (string.IsNullOrEmpty(endpoint.TransportProfileUri) ||
                                endpoint.TransportProfileUri == session.Context.ChannelContext.TransportProfileUri)
                            {
                                found = true;
                                break;
                            }
                        }
                    }
                }
            }

            if (excludeMode)
            {
                return !found;
            }
            return found;
        }

        #endregion

        #region Identity
        private static bool IsIdentityConfigured(
            RoleModel role,
            UserIdentityToken userToken,
            UserIdentity identity,
            Session session)
        {
            // Rules are alternatives. The first rule that matches grants the identity, and unknown
            // criteria types are ignored.
            foreach (IdentityMappingRuleType identityMappingRuleType in role.Identities)
            {
                switch (identityMappingRuleType.CriteriaType)
                {
                    case IdentityCriteriaType.Anonymous:
                        {
                            if (userToken is AnonymousIdentityToken)
                            {
                                return true;
                            }
                            break;
                        }
                    case IdentityCriteriaType.AuthenticatedUser:
                        {
                            if (userToken is not AnonymousIdentityToken)
                            {
                                return true;
                            }
                            break;
                        }
                    case IdentityCriteriaType.UserName:
                        {
                            if (userToken is UserNameIdentityToken userNameToken &&
                                userNameToken.UserName == identityMappingRuleType.Criteria)
                            {
                                return true;
                            }
                            break;
                        }
                    case IdentityCriteriaType.Thumbprint:
                        {
                            if (userToken is X509IdentityToken x509Token)
                            {
                                // Thumbprints are compared case-insensitively. A rule also matches
                                // when its thumbprint belongs to any issuer in the certificate's
                                // issuer list, so one CA thumbprint can cover all users it issued.
                                if (string.Compare(x509Token.Certificate.Thumbprint, identityMappingRuleType.Criteria, true) == 0)
                                {
                                    return true;
                                }

                                // check for user signed by the trusted issuing CA
                                if (x509Token.Certificate.Issuers != null)
                                {
                                    foreach (ICertificate certificate in x509Token.Certificate.Issuers)
                                    {
                                        if (string.Compare(certificate.Thumbprint, identityMappingRuleType.Criteria, true) == 0)
                                        {
                                            return true;
                                        }
                                    }
                                }
                            }
                            break;
                        }
                    case IdentityCriteriaType.X509Subject:
                        {
                            if (userToken is X509IdentityToken x509Token &&
                                NormeTra.UaBase.SecurityUtils.CompareDistinguishedName(identityMappingRuleType.Criteria, x509Token.Certificate.SubjectName))
                            {
                                return true;
                            }
                            break;
                        }
                    case IdentityCriteriaType.Application:
                        {
                            // The Application criterion needs an anonymous token on a secured
                            // channel. The rule's URI must equal both the client certificate URI
                            // and the URI the client declared in its session description.
                            if (userToken is AnonymousIdentityToken &&
                                session.Context.SecurityMode != MessageSecurityMode.None &&
                                identityMappingRuleType.Criteria == session.ClientCertificate.ApplicationUri &&
                                identityMappingRuleType.Criteria == session.SessionDiagnostics.SessionDiagnostics.ClientDescription.ApplicationUri)
                            {
                                return true;
                            }
                            break;
                        }
                    case IdentityCriteriaType.TrustedApplication:
                        {
                            // TrustedApplication depends only on channel security (Sign or
                            // SignAndEncrypt), whatever token type the user presented.
                            if (session.Context.SecurityMode == MessageSecurityMode.Sign ||
                                session.Context.SecurityMode == MessageSecurityMode.SignAndEncrypt)
                            {
                                return true;
                            }
                            break;
                        }
                    default:
                        {
                            break;
                        }
                }
            }
            return false;
        }
        #endregion

        #region Role helper

        /// <summary>
        /// Translates one or more <see cref="NodeId"/> of RoleTypes into a list of corresponding internal RoleIds.
        /// </summary>
        /// <param name="roleIds">One or more UaNodes of RoleTypes</param>
        /// <returns>List of internal RoleIds</returns>
        public List<uint> GetRoleIds(IEnumerable<NodeId> roleIds)
        {
            // A null sequence throws at once. Each element must be a configured role NodeId.
            if (roleIds == null) { throw new ArgumentNullException(nameof(roleIds)); }

            List<uint> identifiers = new List<uint>();

            // all roleIds found in the configurations must be handled, although it should result in an internal error.
            foreach (NodeId roleId in roleIds)
            {
                // The first unknown NodeId throws, and ids gathered so far are discarded with it.
                if (EffectiveRoleConfigurations.TryGetValue(roleId, out RoleModel role))
                {
                    identifiers.Add(role.Id);
                }
                else
                {
                    throw new ArgumentOutOfRangeException(nameof(roleIds), $"{roleId} not a configured RoleId");
                }
            }

            return identifiers;
        }

        /// <summary>
        /// Translates a list of internal Role identifiers to a list of the corresponding <see cref="NodeId"/> of RoleTypes. 
        /// Opposite version to <see cref="GetRoleIds(IEnumerable{NodeId})"/>, which translates a list of target <see cref="NodeId"/> of <c>RoleTypes</c> to a list of 
        /// internal Role identifiers.
        /// </summary>
        /// <param name="identifiers">One or more identifiers of Roles. Each Role identifier is retrieved from a <see cref="ActivateSession"/> call.</param>
        /// <returns>List of target Nodes (RoleTypes) for call to configuration methods to modify the corresponding configuration.</returns>
        public List<NodeId> GetRoleNodeIds(IEnumerable<uint> identifiers)
        {
            // A null sequence throws at once. Each id must belong to a configured role, otherwise
            // the call throws.
            if (identifiers == null) { throw new ArgumentNullException(nameof(identifiers)); }

            List<NodeId> roleIds = new List<NodeId>();

            foreach (uint id in identifiers)
            {
                // Linear search per id, because the dictionary is keyed by NodeId. FirstOrDefault
                // yields a default pair with a null Value when nothing matches, which is why Value
                // is checked.
                var match = this.EffectiveRoleConfigurations.FirstOrDefault(role => role.Value.Id == id);
                if (match.Value != null)
                {
                    roleIds.Add(match.Key);
                }
                else
                {
                    throw new ArgumentOutOfRangeException(nameof(identifiers), $"{id} not an identifier for a configured Role");
                }
            }

            return roleIds;
        }
        #endregion

        #region User Management

        /// <summary>
        /// Users stores and manages a list of user profiles from a configured file.
        /// </summary>
        public IUserManager UserManager => m_userManager;
        /// <summary>
        /// Gets the UserManagement Object Model instance
        /// </summary>
        public UserManagementModel UserManagementModel => m_userManagementModel;

        void SetUserManagementIfConfigured()
        {
            if (this.Settings.UserIdentitySettings == null || this.Settings.UserIdentitySettings.UserManagement == null)
            {
                return;
            }

            if (TraceBase<TraceServerModuleInfo>.IncludeProgramFlow) { TraceBase<TraceServerModuleInfo>.ProgramFlow("=> ServerManager.SetUserManagementIfConfigured"); }

            try
            {
                // The user manager must be created first, because CreateUserManagementModel passes
                // m_userManager to the model constructor.
                m_userManager = CreateUserManager();
                m_userManagementModel = CreateUserManagementModel();

                // An override may return null for either object. The model is then not linked to
                // the UserManagement node.
                if (m_userManager != null && m_userManagementModel != null)
                {
                    m_userManagementModel.ModelHandle = m_rootNodeManager.LinkModelToNode(
                        ObjectIds.UserManagement,
                        m_userManagementModel,
                        null,
                        null,
                        1000,
                        false);
                }
            }
            catch (Exception ex)
            {
                if (TraceBase<TraceServerModuleInfo>.IncludeError)
                {
                    TraceBase<TraceServerModuleInfo>.Error(ex, "Error setting UserManagement");
                }
                // The exception is logged and rethrown, so a bad user management configuration
                // stops this step instead of being ignored.
                throw;
            }
            finally
            {
                if (TraceBase<TraceServerModuleInfo>.IncludeProgramFlow) { TraceBase<TraceServerModuleInfo>.ProgramFlow("<= ServerManager.SetUserManagementIfConfigured"); }
            }
        }

        /// <summary>
        /// Creates the user manager 'IUserManager'. Will also be used to validate credentials of the users. Additionally the file will be made accessible via FileTransfer.
        /// </summary>
        public virtual IUserManager CreateUserManager()
        {
            if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall) { TraceBase<TraceServerModuleInfo>.InterfaceCall("=> ServerManager.CreateUserManager"); }

            try
            {
                // NOTE: A custom implementation of IUserManager can be set through RequestContext.Session.Server.RootNodeManager.LinkModelToNode(ObjectIds.UserManagement, new UserManagementModel(customUserManager));

                // 1. Validate settings
                if (string.IsNullOrEmpty(this.Settings.UserIdentitySettings.UserManagement.FilePath))
                {
                    // User management is configured but has no file path, which is treated as a
                    // configuration error.
                    throw new StatusException(StatusCodes.BadConfigurationError);
                }

                // Allows to get the full path in the logs:
                this.Settings.UserIdentitySettings.UserManagement.FilePath = FilePathUtils.GetAbsoluteFilePath(this.Settings.UserIdentitySettings.UserManagement.FilePath, new FilePathSettings() { ReturnValidButMissing = true });

                IUserManager result;

                // 2. Try to load file
                List<UserProfile> userProfiles = UserManagementHandler.Load(new FileInfo(this.Settings.UserIdentitySettings.UserManagement.FilePath));

                // NOTE: It is possible to return null and still register the UserManagementModel - so that users can configure the file (timeout feature will not work).

                if (userProfiles == null)
                {
                    // No profiles loaded: the manager starts empty, and the model can still be
                    // registered so users can be configured.
                    result = new FileBasedUserManager(this);
                }
                else
                {
                    // Check maximum number of users
                    if (this.Settings.UserIdentitySettings.UserManagement.MaxUsers != 0 && userProfiles.Count > this.Settings.UserIdentitySettings.UserManagement.MaxUsers)
                    {
                        throw new StatusException(StatusCodes.BadConfigurationError, "Number of configured users is higher than allowed by server configuration.");
                    }

                    result = new FileBasedUserManager(this, userProfiles);
                }

                return result;
            }
            finally
            {
                if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall) { TraceBase<TraceServerModuleInfo>.InterfaceCall("<= ServerManager.CreateUserManager"); }
            }
        }

        /// <summary>
        /// Creates the UserManagementModel. Can be overriden to offer e.g. a custom UserManagerModel.
        /// PasswordRestrictions are loaded from config (optional) - however they are not being used and only informational. 
        /// Enforcing them is the duty of the IUserManager implementation/integration.
        /// </summary>
        public virtual UserManagementModel CreateUserManagementModel()
        {
            if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall) { TraceBase<TraceServerModuleInfo>.InterfaceCall("=> ServerManager.CreateUserManagementModel"); }

            try
            {
                // 1. Validate settings
                if (this.Settings.UserIdentitySettings.UserManagement.PasswordOptions > 511u)
                {
                    throw new StatusException(StatusCodes.BadConfigurationError);
                }

                UserManagementModel result = new UserManagementModel(m_userManager);

                // Users are loaded into the model before the password settings are assigned.
                result.UpdateUsers();

                // Load optional "free text" restrictions from configuration and register these strings in ResourceManager:
                if (this.Settings.UserIdentitySettings.UserManagement.PasswordRestrictions != null)
                {
                    foreach (LocalizedDescriptionText l in this.Settings.UserIdentitySettings.UserManagement.PasswordRestrictions)
                    {
                        // Every locale's text is registered under the one resource key, so the
                        // LocalizedText below resolves to the text of the requesting locale.
                        this.ResourceManager.Add(USERMANAGEMENT_PASSWORDRESTRICTIONS, l.Locale, l.Text);
                    }
                }

                // The English string is the fallback text when no configured locale applies.
                result.PasswordRestrictions = new LocalizedText(USERMANAGEMENT_PASSWORDRESTRICTIONS, "", "A textual description of the PasswordOptions");
                // The password length range is taken from configuration as is: Low from
                // MinPasswordLength, High from MaxPasswordLength.
                result.PasswordLength = new NormeTra.UaBase.Range() { High = this.Settings.UserIdentitySettings.UserManagement.MaxPasswordLength, Low = this.Settings.UserIdentitySettings.UserManagement.MinPasswordLength };
                result.PasswordOptions = (PasswordOptionsMask)this.Settings.UserIdentitySettings.UserManagement.PasswordOptions;

                return result;
            }
            finally
            {
                if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall) { TraceBase<TraceServerModuleInfo>.InterfaceCall("<= ServerManager.CreateUserManagementModel"); }
            }
        }
        #endregion

        #region Private Fields
        private readonly object m_lock = new object();
        private readonly string USERMANAGEMENT_PASSWORDRESTRICTIONS = "USERMANAGEMENT_PASSWORDRESTRICTIONS";
        #endregion
    }
}
