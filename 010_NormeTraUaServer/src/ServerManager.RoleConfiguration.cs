/*
 * Loads a role configuration file named in the settings and maps its roles onto RoleType objects
 * under the server's RoleSet, while rebuilding a map from role NodeId to RoleModel.
 * CallLoadRoleConfiguration must run first, because it stores the loaded object in
 * RoleConfigurations, which every later step reads and changes.
 * AddRoleConfigurationsContentToAddressspace then starts a new map and adds default models for
 * well-known roles the configuration lacks. Next it creates the roles in the server namespace,
 * fills in each configured role, and finally appends RoleSet roles that are still unmapped back
 * into RoleConfigurations. PersistRoleConfigurations and PersistPubSubConfiguration write
 * configuration back out.
 */
namespace NormeTra.UaServer
{
    #region Using Directives
    using System;
    using System.IO;
    using System.Net;
    using System.Linq;
    using System.Collections.Generic;
    using System.Collections.Concurrent;
    using NormeTra.UaBase;
    using NormeTra.UaServer;
    using NormeTra.UaSchema;
    using NormeTra.UaServer.Model;
    using NormeTra.UaServer.RoleConfiguration;
    #endregion

    public partial class ServerManager
    {
        #region Private Members

        /// <summary>
        /// Does nothing when no PubSub file is set; otherwise it writes the configuration as a UA
        /// binary file using m_messageContext. Any failure is logged and rethrown with its original
        /// stack trace, so the caller decides how to react.
        /// </summary>
        protected virtual void PersistPubSubConfiguration(PubSubConfiguration2DataType configuration)
        {
            if (TraceServerModuleInfo.IncludeInterfaceCall)
            {
                TraceServerModuleInfo.InterfaceCall("=> ServerMaanger.PersistPubSubConfiguration");
            }

            // The field is read once into a local, so the null check and the Save call work on the
            // same value.
            var file = m_pubSubConfigurationFile;
            if (file == null)
            {
                return;
            }

            try
            {
                UABinaryFileDataType.Save(file, configuration, m_messageContext);
            }
            catch (Exception ex1)
            {
                if (TraceServerModuleInfo.IncludeError)
                {
                    TraceServerModuleInfo.Error(ex1, "Unexpected error while saving the PubSub configuration.");
                }

                throw;
            }
            finally
            {
                if (TraceServerModuleInfo.IncludeInterfaceCall)
                {
                    TraceServerModuleInfo.InterfaceCall("<= ServerMaanger.PersistPubSubConfiguration");
                }
            }
        }

        #endregion

        #region Role Management Members

        /// <summary>
        /// Null when no role configuration path is set. Later steps change it in place:
        /// AddRolesForServerNamespace rewrites namespace entries, and LinkUnconfiguredRoles
        /// replaces the Roles and NamespaceTable arrays with larger copies.
        /// </summary>
        public RoleConfigurations RoleConfigurations { get; private set; }

        /// <summary>
        /// Replaced by a new, empty dictionary on each AddRoleConfigurationsContentToAddressspace
        /// call. LinkUnconfiguredRoles uses its keys to decide which RoleSet roles still lack a
        /// model.
        /// </summary>
        public Dictionary<NodeId, RoleModel> EffectiveRoleConfigurations { get; private set; }

        /// <summary>
        /// Returns null when no file path is configured. Only exceptions from
        /// RoleConfigurationHandler.Load are wrapped in a StatusException with
        /// BadConfigurationError. A missing file or a bad path from TryGetRoleConfigFilename
        /// propagates unwrapped, because those errors arise outside the inner try.
        /// </summary>
        protected virtual RoleConfigurations LoadRoleConfigurations()
        {
            if (TraceServerModuleInfo.IncludeInterfaceCall)
            {
                TraceServerModuleInfo.InterfaceCall("=> ServerManager.LoadRoleConfigurations");
            }

            try
            {
                if (TryGetRoleConfigFilename(out var file))
                {
                    try
                    {
                        return RoleConfigurationHandler.Load(file);
                    }
                    catch (Exception ex)
                    {
                        throw new StatusException(ex, StatusCodes.BadConfigurationError);
                    }
                }

                return null;
            }
            finally
            {
                if (TraceServerModuleInfo.IncludeInterfaceCall)
                {
                    TraceServerModuleInfo.InterfaceCall("<= ServerManager.LoadRoleConfigurations");
                }
            }
        }

        /// <summary>
        /// Returns false only for a null or empty setting. A path that is set is made absolute, and
        /// a file that does not exist throws instead of returning false, so a configured but
        /// missing file counts as an error rather than as no configuration.
        /// </summary>
        private bool TryGetRoleConfigFilename(out FileInfo file)
        {
            string filePath = m_settings.RoleConfigurationsFilePath;
            if (string.IsNullOrEmpty(filePath))
            {
                file = null;
                return false;
            }

            try
            {
                filePath = FilePathUtils.GetAbsoluteFilePath(filePath);
                file = new FileInfo(filePath);
            }
            catch (Exception ex)
            {
                if (TraceServerModuleInfo.IncludeError)
                {
                    TraceServerModuleInfo.Error(ex, "Unexpected error while evaluating RoleConfiguration filename.");
                }

                throw;
            }

            // The existence check comes after the absolute-path conversion, so the exception
            // reports the full resolved name.
            if (!file.Exists)
            {
                throw new FileNotFoundException("Could not find configured role configuration.", file.FullName);
            }

            if (TraceServerModuleInfo.IncludeInfo)
            {
                TraceServerModuleInfo.Info("Role configuration file configured: " + file.FullName);
            }

            return true;
        }

        /// <summary>
        /// Stores the result of the virtual loader in RoleConfigurations. When loading throws, the
        /// assignment does not happen, the previous value stays, and the error is logged and
        /// rethrown.
        /// </summary>
        private void CallLoadRoleConfiguration()
        {
            if (TraceServerModuleInfo.IncludeInterfaceCall)
            {
                TraceServerModuleInfo.InterfaceCall("CALL ServerManager.LoadRoleConfigurations");
            }

            try
            {
                RoleConfigurations = LoadRoleConfigurations();
            }
            catch (Exception ex)
            {
                if (TraceServerModuleInfo.IncludeError)
                {
                    TraceServerModuleInfo.Error(ex, "Unexpected error while loading RoleConfiguration.");
                }

                throw;
            }
            finally
            {
                if (TraceServerModuleInfo.IncludeInterfaceCall)
                {
                    TraceServerModuleInfo.InterfaceCall("RETURNED ServerManager.LoadRoleConfigurations");
                }
            }
        }

        /// <summary>
        /// Refuses to save before a configuration has been loaded. A null RoleConfigurations, which
        /// is the state when no file is configured, raises a plain exception; that exception and
        /// any Save failure are logged and rethrown.
        /// </summary>
        public virtual void PersistRoleConfigurations()
        {
            if (TraceServerModuleInfo.IncludeInterfaceCall)
            {
                TraceServerModuleInfo.InterfaceCall("=> ServerMaanger.PersistRoleConfigurations");
            }

            try
            {
                if (RoleConfigurations == null)
                {
                    throw new Exception("Configuration error: RoleConfigurations cannot be saved, because Role configuration has not been initialized.");
                }

                RoleConfigurationHandler.Save(RoleConfigurations);
            }
            catch (Exception ex1)
            {
                if (TraceServerModuleInfo.IncludeError)
                {
                    TraceServerModuleInfo.Error(ex1, "Unexpected error while save RoleConfiguration.");
                }

                throw;
            }
            finally
            {
                if (TraceServerModuleInfo.IncludeInterfaceCall)
                {
                    TraceServerModuleInfo.InterfaceCall("<= ServerMaanger.PersistRoleConfigurations");
                }
            }
        }
        
        private void AddRoleConfigurationsContentToAddressspace()
        {
            if (TraceServerModuleInfo.IncludeInterfaceCall)
            {
                TraceServerModuleInfo.InterfaceCall("=> ServerManager.AddRoleConfigurationsContentToAddressspace");
            }

            try
            {
                // A fresh dictionary, so repeated calls never keep models from an earlier run. If
                // a later step throws, the dictionary keeps only the entries linked up to that
                // point.
                EffectiveRoleConfigurations = new Dictionary<NodeId, RoleModel>();
                // Add AnonymousRole und AuthenticatedUserRole first
                SetAnonymousAndAuthenticatedUser();

                // Without a configuration only the defaults are mapped. LinkUnconfiguredRoles is
                // skipped too, which matters because it dereferences RoleConfigurations.
                if (RoleConfigurations == null)
                {
                    return;
                }

                // Must come before the loop, so that roles in the server namespace already exist
                // when the BrowseName read below checks each role.
                AddRolesForServerNamespace();

                foreach (RoleType role in RoleConfigurations.Roles)
                {
                    var roleId = NodeIdOfRole(role.NodeId);

                    // A null BrowseName is taken to mean that no node exists for the role. A
                    // single missing role aborts the whole mapping with an exception.
                    if (InternalClient.ReadAttribute<QualifiedName>(DefaultRequestContext, roleId, Attributes.BrowseName) == null)
                    {
                        if (TraceServerModuleInfo.IncludeError)
                        {
                            TraceServerModuleInfo.Error($"Error when mapping role configuration to the address space. Role {role.Name} with NodeId {roleId} not found.");
                        }

                        throw new Exception($"Role {role.Name} with NodeId {roleId} not found");
                    }

                    CreateRolePropertiesIfRequiredAndSetContent(role, roleId);

                    RemoveRoleMethodsIfRequired(roleId, role);
                }

                // Runs after the loop, so every configured role is already a key in
                // EffectiveRoleConfigurations and only roles that are truly unconfigured get
                // appended.
                LinkUnconfiguredRoles();
            }
            finally
            {
                if (TraceServerModuleInfo.IncludeInterfaceCall)
                {
                    TraceServerModuleInfo.InterfaceCall("<= ServerManager.AddRoleConfigurationsContentToAddressspace");
                }
            }
        }

        /// <summary>
        /// Browses HasComponent references, subtypes included, forward from the RoleSet. Each
        /// target typed as RoleType that has no model yet is appended to RoleConfigurations, with
        /// its namespace URI where needed, and is then mapped. RoleConfigurations and its
        /// NamespaceTable and Roles arrays must be non-null.
        /// </summary>
        internal void LinkUnconfiguredRoles()
        {
            if (TraceServerModuleInfo.IncludeInterfaceCall)
            {
                TraceServerModuleInfo.InterfaceCall("=> ServerManager.LinkUnconfiguredRoles");
            }

            try
            {
                var browseDescription = new BrowseDescription
                {
                    BrowseDirection = BrowseDirection.Forward,
                    NodeId = ObjectIds.Server_ServerCapabilities_RoleSet,
                    ReferenceTypeId = ReferenceTypeIds.HasComponent,
                    IncludeSubtypes = true,
                    ResultMask = (uint)BrowseResultMask.All
                };

                foreach (var referenceDescription in InternalClient.Browse(DefaultRequestContext, view: null, browseDescription))
                {
                    // The double negation reads as "the type definition equals RoleType". Targets
                    // whose type definition is a subtype of RoleType are not matched.
                    if (referenceDescription.TypeDefinition != null && !(referenceDescription.TypeDefinition.ToNodeId(NamespaceUris) != ObjectTypeIds.RoleType))
                    {
                        // The ExpandedNodeId is resolved against the server's NamespaceUris, which
                        // gives the same key form that the dictionary uses.
                        var roleId = referenceDescription.NodeId.ToNodeId(NamespaceUris);
                        if (!EffectiveRoleConfigurations.ContainsKey(roleId))
                        {
                            var namespaceUri = NamespaceUris[roleId.NamespaceIndex];
                            AddNamespaceUriIfRequired(namespaceUri);
                            AddRole(roleId, referenceDescription);
                        }
                    }
                }
            }
            finally
            {
                if (TraceServerModuleInfo.IncludeInterfaceCall)
                {
                    TraceServerModuleInfo.InterfaceCall("<= ServerManager.LinkUnconfiguredRoles");
                }
            }

            // Appends the URI at the end, so indices already used by NodeId strings in the
            // configuration stay valid. For example, ["urn:a"] plus "urn:b" gives
            // ["urn:a","urn:b"], and "urn:b" gets index 1.
            void AddNamespaceUriIfRequired(string namespaceUri)
            {
                if (RoleConfigurations.NamespaceTable.Contains(namespaceUri))
                {
                    return;
                }

                var newNamespaceTable = RoleConfigurations.NamespaceTable;
                Array.Resize(ref newNamespaceTable, newNamespaceTable.Length + 1);
                newNamespaceTable[RoleConfigurations.NamespaceTable.Length] = namespaceUri;
                RoleConfigurations.NamespaceTable = newNamespaceTable;
            }

            // Re-encodes the server NodeId using the configuration's own namespace table and takes
            // the name from the BrowseName. For example, a URI at server index 3 but configuration
            // index 1 is stored with namespace index 1.
            void AddRole(NodeId roleId, ReferenceDescription roleNode)
            {
                var namespaceUri = NamespaceUris[roleId.NamespaceIndex];
                var roleConfigurationNamespaceTable = new NamespaceTable(RoleConfigurations.NamespaceTable);

                var role = new RoleType
                {
                    NodeId = new NodeId(roleId.IdType, roleId.Identifier, (ushort)roleConfigurationNamespaceTable.IndexOf(namespaceUri)).ToString(),
                    Name = roleNode.BrowseName.Name
                };

                // Resize copies the array into a new, longer one. The new element goes at the old
                // length, and the property is then pointed at the copy.
                var newRoles = RoleConfigurations.Roles;
                Array.Resize(ref newRoles, RoleConfigurations.Roles.Length + 1);
                newRoles[RoleConfigurations.Roles.Length] = role;
                RoleConfigurations.Roles = newRoles;

                // Only the content is mapped here. CreateRolePropertiesIfRequiredAndSetContent is
                // not called, so no Applications or Endpoints properties are created for these
                // roles.
                SetRoleContent(role, roleId);
                RemoveRoleMethodsIfRequired(roleId, role);
            }
        }

        /// <summary>
        /// Replaces the "[server]" and "&lt;server&gt;" placeholders in the configuration's
        /// namespace table with the server's own URI at index 1. If no entry matches, and none
        /// already holds that URI, nothing is created. Otherwise every configured role that
        /// resolves to namespace index 1 is created as a RoleType object under the RoleSet.
        /// </summary>
        private void AddRolesForServerNamespace()
        {
            if (TraceServerModuleInfo.IncludeInterfaceCall)
            {
                TraceServerModuleInfo.InterfaceCall("=> ServerManager.AddRolesForServerNamespace");                
            }

            try
            {
                var adjust = false;
                for (var i = 0; i < RoleConfigurations.NamespaceTable.Length; i++)
                {
                    var ns = RoleConfigurations.NamespaceTable[i];
                    if (ns == "[server]" || ns == "<server>" || ns == NamespaceUris[1])
                    {
                        // The change is made in place, so NodeIdOfRole later resolves these
                        // entries to server namespace index 1.
                        RoleConfigurations.NamespaceTable[i] = NamespaceUris[1];
                        adjust = true;
                    }
                }

                if (!adjust)
                {
                    return;
                }

                // check the role configurations from the role configuration object
                foreach (var roleType in RoleConfigurations.Roles)
                {
                    var roleId = NodeIdOfRole(roleType.NodeId);

                    // Roles in other namespaces are not created here. The caller's BrowseName read
                    // requires that they already exist.
                    if (roleId.NamespaceIndex != 1)
                    {
                        continue;
                    }

                    // The node is created with the NodeId from the configuration and a BrowseName
                    // in namespace 1. The four basic properties are always requested as children.
                    CreateObjectSettings createObjectSettings = new()
                    {
                        RequestedNodeId = roleId,
                        BrowseName = new QualifiedName(roleType.Name, 1),
                        ParentNodeId = ObjectIds.Server_ServerCapabilities_RoleSet,
                        ReferenceTypeId = ReferenceTypeIds.HasComponent,
                        TypeDefinitionId = ObjectTypeIds.RoleType,
                        ChildrenSettings =
                        {
                            // always add all basic properties
                            new() { BrowsePath = { "Applications" } },
                            new() { BrowsePath = { "ApplicationsExclude" } },
                            new() { BrowsePath = { "Endpoints" } },
                            new() { BrowsePath = { "EndpointsExclude" } },
                        }
                    };

                    // add all online configuration related properties if we have OnlineConfiguration enabled
                    var childrenSettings = createObjectSettings.ChildrenSettings;
                    // The Add and Remove method children are requested only when the configuration
                    // enables online configuration.
                    if (RoleConfigurations.EnableOnlineConfiguration)
                    {
                        childrenSettings.Add(new ChildInstanceSettings { BrowsePath = { "AddApplication" } });
                        childrenSettings.Add(new ChildInstanceSettings { BrowsePath = { "AddEndpoint" } });
                        childrenSettings.Add(new ChildInstanceSettings { BrowsePath = { "AddIdentity" } });
                        childrenSettings.Add(new ChildInstanceSettings { BrowsePath = { "RemoveApplication" } });
                        childrenSettings.Add(new ChildInstanceSettings { BrowsePath = { "RemoveEndpoint" } });
                        childrenSettings.Add(new ChildInstanceSettings { BrowsePath = { "RemoveIdentity" } });
                    }

                    // add custom configuration node if we have it configured
                    if (roleType.CustomConfiguration)
                    {
                        childrenSettings.Add(new ChildInstanceSettings { BrowsePath = { "CustomConfiguration" } });
                    }

                    // Called once per role; a failure here ends the loop and reaches the caller
                    // after the trace in finally.
                    CoreNodeManager.CreateObject(DefaultRequestContext, createObjectSettings);
                }
            }
            finally
            {
                if (TraceServerModuleInfo.IncludeInterfaceCall)
                {
                    TraceServerModuleInfo.InterfaceCall("<= ServerManager.AddRolesForServerNamespace");
                }
            }
        }

        /// <summary>
        /// Parses the NodeId string against the configuration's namespace table and the server's
        /// NamespaceUris. This is the inverse of the re-encoding in AddRole, and it reads the table
        /// after the server placeholders have been replaced.
        /// </summary>
        private NodeId NodeIdOfRole(string nodeIdFromConfiguration)
        {
            return NodeId.Parse(
                nodeIdFromConfiguration,
                new NamespaceTable(RoleConfigurations.NamespaceTable),
                NamespaceUris);
        }
        
        /// <summary>
        /// Follows one forward HasProperty step with the given browse name from the role node. It
        /// returns null when the status is bad or there are no targets; when there are several
        /// targets, the first one is used.
        /// </summary>
        private NodeId GetPropertyId(NodeId roleId, string browseName)
        {
            var result = new BrowsePathResult();
            var err = InternalClient.Translate(
                DefaultRequestContext,
                roleId,
                new RelativePath
                {
                    Elements = new RelativePathElementCollection
                    {
                        new RelativePathElement
                        {
                            IsInverse = false,
                            ReferenceTypeId = ReferenceTypeIds.HasProperty,
                            TargetName = new QualifiedName(browseName)
                        }
                    }
                }, 
                0, 
                result);

            if (err.IsBad())
            {
                return null;
            }

            if (result.Targets == null || result.Targets.Count == 0)
            {
                return null;
            }

            return (NodeId)result.Targets[0].TargetId;
        }

        /// <summary>
        /// Returns an existing property id unchanged. Otherwise it copies the attributes of the
        /// RoleType instance declaration and adds a PropertyType child under the role through
        /// RootNodeManager. instanceDeclaration must be non-null whenever propertyId is null.
        /// </summary>
        private NodeId CreatePropertyIfRequired(NodeId roleId, NodeId propertyId, VariableNode instanceDeclaration)
        {
            if (propertyId != null)
            {
                return propertyId;
            }

            var createVariableAttributesSettings = new CreateVariableSettings()
            {
                AccessLevel = instanceDeclaration.AccessLevel,
                ArrayDimensions = instanceDeclaration.ArrayDimensions,
                BrowseName = instanceDeclaration.BrowseName,
                DataType = instanceDeclaration.DataType,
                Description = instanceDeclaration.Description,
                DisplayName = instanceDeclaration.DisplayName,
                Historizing = instanceDeclaration.Historizing,
                MinimumSamplingInterval = instanceDeclaration.MinimumSamplingInterval,
                ParentAsOwner = true,
                ParentNodeId = roleId,
                ReferenceTypeId = ReferenceTypeIds.HasProperty,
                TypeDefinitionId = VariableTypeIds.PropertyType,
            };

            // Only the Attributes of the variable settings are reused; the node itself is added
            // through AddNodeSettings with the same parent, reference and type.
            var addNodeSettings = new AddNodeSettings()
            {
                BrowseName = instanceDeclaration.BrowseName,
                ParentNodeId = roleId,
                ReferenceTypeId = ReferenceTypeIds.HasProperty,
                TypeDefinitionId = VariableTypeIds.PropertyType,
                Attributes = createVariableAttributesSettings.Attributes
            };

            RootNodeManager.AddNode(DefaultRequestContext, addNodeSettings, out var newNodeId);

            return newNodeId;
        }

        /// <summary>
        /// Builds a default model for each of the three well-known roles (Anonymous,
        /// AuthenticatedUser, TrustedApplication) when the configuration has no entry for it, links
        /// that model and calls RemoveRoleMethods on the role. A configured role counts only when
        /// its NodeId string equals the id's ToString exactly.
        /// </summary>
        private void SetAnonymousAndAuthenticatedUser()
        {
            if (RoleConfigurations == null ||
                RoleConfigurations.Roles == null ||
                RoleConfigurations.Roles.FirstOrDefault(r => r.NodeId == ObjectIds.WellKnownRole_Anonymous.ToString()) == null)
            {
                var anonymous = GetRoleModel(ObjectIds.WellKnownRole_Anonymous, null);
                anonymous.ApplicationsExclude = true;
                anonymous.EndpointsExclude = true;
                // Anonymous also matches the AuthenticatedUser criteria, so a user who signs in
                // gets both default roles.
                anonymous.Identities = new[]
                {
                    new IdentityMappingRuleType { CriteriaType = IdentityCriteriaType.Anonymous },
                    new IdentityMappingRuleType { CriteriaType = IdentityCriteriaType.AuthenticatedUser },
                };

                LinkRoleModel(ObjectIds.WellKnownRole_Anonymous, anonymous);

                // remove unsupported role methods
                RemoveRoleMethods(ObjectIds.WellKnownRole_Anonymous);
            }

            if (RoleConfigurations == null ||
                RoleConfigurations.Roles == null ||
                RoleConfigurations.Roles.FirstOrDefault(r => r.NodeId == ObjectIds.WellKnownRole_AuthenticatedUser.ToString()) == null)
            {
                var authenticatedUser = GetRoleModel(ObjectIds.WellKnownRole_AuthenticatedUser, null);
                authenticatedUser.ApplicationsExclude = true;
                authenticatedUser.EndpointsExclude = true;
                authenticatedUser.Identities = new[]
                {
                    new IdentityMappingRuleType { CriteriaType = IdentityCriteriaType.AuthenticatedUser }
                };

                LinkRoleModel(ObjectIds.WellKnownRole_AuthenticatedUser, authenticatedUser);

                // remove unsupported role methods
                RemoveRoleMethods(ObjectIds.WellKnownRole_AuthenticatedUser);
            }

            if (RoleConfigurations == null ||
                RoleConfigurations.Roles == null ||
                RoleConfigurations.Roles.FirstOrDefault(r => r.NodeId == ObjectIds.WellKnownRole_TrustedApplication.ToString()) == null)
            {
                var trustedApplication = GetRoleModel(ObjectIds.WellKnownRole_TrustedApplication, null);
                trustedApplication.ApplicationsExclude = true;
                trustedApplication.EndpointsExclude = true;
                trustedApplication.Identities = new[]
                {
                    new IdentityMappingRuleType { CriteriaType = IdentityCriteriaType.TrustedApplication }
                };

                LinkRoleModel(ObjectIds.WellKnownRole_TrustedApplication, trustedApplication);

                // remove unsupported role methods
                RemoveRoleMethods(ObjectIds.WellKnownRole_TrustedApplication);
            }
        }

        /// <summary>
        /// Looks up all four properties first, then creates only the missing ones whose mode is not
        /// None. The ids that come back are discarded, and SetRoleContent fills in the model.
        /// </summary>
        private void CreateRolePropertiesIfRequiredAndSetContent(RoleType role, NodeId roleId)
        {
            var applicationPropertyId = GetPropertyId(roleId, "Applications");
            var applicationExcludePropertyId = GetPropertyId(roleId, "ApplicationsExclude");
            var endpointPropertyId = GetPropertyId(roleId, "Endpoints");
            var endpointExcludePropertyId = GetPropertyId(roleId, "EndpointsExclude");

            if (role.ApplicationsMode != Mode.None)
            {
                CreatePropertyIfRequired(roleId, applicationPropertyId, CoreNodeManager.FindInMemoryNode(VariableIds.RoleType_Applications) as VariableNode);
                CreatePropertyIfRequired(roleId, applicationExcludePropertyId, CoreNodeManager.FindInMemoryNode(VariableIds.RoleType_ApplicationsExclude) as VariableNode);
            }

            if (role.EndpointsMode != Mode.None)
            {
                CreatePropertyIfRequired(roleId, endpointPropertyId, CoreNodeManager.FindInMemoryNode(VariableIds.RoleType_Endpoints) as VariableNode);
                CreatePropertyIfRequired(roleId, endpointExcludePropertyId, CoreNodeManager.FindInMemoryNode(VariableIds.RoleType_EndpointsExclude) as VariableNode);
            }

            SetRoleContent(role, roleId);
        }

        /// <summary>
        /// For each list, Mode.None gives an exclude flag with a null list, while Exclude and Fixed
        /// copy the configured list and set the flag only for Exclude. For example, EndpointsMode
        /// Fixed gives EndpointsExclude false with normalized endpoints. Any other mode value
        /// leaves the model's fields as GetRoleModel returned them.
        /// </summary>
        private void SetRoleContent(RoleType role, NodeId roleId)
        {
            var roleModel = GetRoleModel(roleId, role);

            switch (role.ApplicationsMode)
            {
                case Mode.None:
                    roleModel.ApplicationsExclude = true;
                    roleModel.Applications = null;
                    break;
                case Mode.Exclude:
                case Mode.Fixed:
                    roleModel.ApplicationsExclude = role.ApplicationsMode == Mode.Exclude;
                    roleModel.Applications = role.Applications;
                    break;
            }

            switch (role.EndpointsMode)
            {
                case Mode.None:
                    roleModel.EndpointsExclude = true;
                    roleModel.Endpoints = null;
                    break;
                case Mode.Exclude:
                case Mode.Fixed:
                    roleModel.EndpointsExclude = role.EndpointsMode == Mode.Exclude;
                    roleModel.Endpoints = role.GetEndpoints();
                    NormalizeRoleConfigurationEndpoints(roleModel);
                    break;
            }

            roleModel.Identities = role.GetIdentities();

            // The CustomConfiguration property is created on demand here, even for roles reached
            // through LinkUnconfiguredRoles.
            if (role.CustomConfiguration)
            {
                var cc = GetPropertyId(roleId, "CustomConfiguration");
                CreatePropertyIfRequired(roleId, cc, CoreNodeManager.FindInMemoryNode(VariableIds.RoleType_CustomConfiguration) as VariableNode);
                roleModel.CustomConfiguration = true;
            }

            LinkRoleModel(roleId, roleModel);
        }

        private static void NormalizeRoleConfigurationEndpoints(RoleModel role)
        {
            if (role.Endpoints == null)
            {
                return;
            }

            if (TraceServerModuleInfo.IncludeProgramFlow)
            {
                TraceServerModuleInfo.ProgramFlow("=> ServerManager.NormalizeRoleConfigurationEndpoints");
            }

            try
            {
                var machineName = Dns.GetHostName();
                foreach (var endpoint in role.Endpoints)
                {
                    var endpointUrl = endpoint.EndpointUrl;
                    var builder = new UriBuilder(endpointUrl);

                    if (SecurityUtils.AreDomainsEqual(builder.Host, "localhost"))
                    {
                        builder.Host = machineName;
                        endpoint.EndpointUrl = builder.ToString();

                        if (TraceServerModuleInfo.IncludeInfo)
                        {
                            TraceServerModuleInfo.Info("Replaced localhost in EndpointUrl for role " + role.RoleType.Name + " by hostname to " + endpoint.EndpointUrl);
                        }
                    }
                }
            }
            finally
            {
                if (TraceServerModuleInfo.IncludeProgramFlow)
                {
                    TraceServerModuleInfo.ProgramFlow("<= ServerManager.NormalizeRoleConfigurationEndpoints");
                }
            }
        }
        #endregion
    }
}
