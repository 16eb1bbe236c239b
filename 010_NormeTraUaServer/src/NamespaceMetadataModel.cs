#region Using Directives
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Security.Cryptography.X509Certificates;
using System.Threading.Tasks;
using System.Xml.Serialization;
using NormeTra.UaBase;
using NormeTra.UaSchema;
using NormeTra.UaServer;
using EndpointType = NormeTra.UaBase.EndpointType;
#endregion

namespace NormeTra
{
    namespace UaServer
    {
        #region Model Data Types
        /// <summary>
        /// The model for the NamespaceMetadataType defined in CoreNodeSet.xml
        /// </summary>
        [UaTypeDefinition(NodeId = 11616, NamespaceUri = Namespaces.OpcUa)]
		public class NamespaceMetadataModel : BaseObjectModel
		{
			#region Constructors
			/// <summary>
			/// A default constructor for the data type.
			/// </summary>
			public NamespaceMetadataModel() : this(null, null)
			{
			}

			/// <summary>
			/// Copies an existing instance.
			/// </summary>
            /// <param name="template">The template to create the new instance from.</param>
            /// <param name="dummy">Use null for this parameter.</param>
			public NamespaceMetadataModel(NamespaceMetadataModel template, DummyArgument dummy = null) : base(template)
			{
                // A null template leaves every field at its default, which is what the
                // parameterless constructor relies on.
                if (template != null)
                {
                    if (template.ConfigurationVersion != null)
                    {
                        ConfigurationVersion = template.ConfigurationVersion;
                    }
                    if (template.DefaultAccessRestrictions != null)
                    {
                        DefaultAccessRestrictions = template.DefaultAccessRestrictions;
                    }
                    if (template.DefaultRolePermissions != null)
                    {
                        // The role permission arrays are shallow-cloned, so the copy owns its own
                        // array while the element objects stay shared with the template.
                        DefaultRolePermissions = template.DefaultRolePermissions.Clone() as RolePermissionType[];
                    }
                    if (template.DefaultUserRolePermissions != null)
                    {
                        DefaultUserRolePermissions = template.DefaultUserRolePermissions.Clone() as RolePermissionType[];
                    }
                    this.IsNamespaceSubset = template.IsNamespaceSubset;
                    if (template.ModelVersion != null)
                    {
                        this.ModelVersion = template.ModelVersion.Clone() as string;
                    }
                    if (template.NamespaceFile != null)
                    {
                        // NamespaceFile is not routed through SetField and has no backing field,
                        // so assigning it raises no change notification, unlike the other
                        // properties.
                        NamespaceFile = new AddressSpaceFileModel(template.NamespaceFile);
                    }
                    this.NamespacePublicationDate = template.NamespacePublicationDate;
                    this.NamespaceUri = template.NamespaceUri == null ? null : template.NamespaceUri.Clone() as string;
                    this.NamespaceVersion = template.NamespaceVersion == null ? null : template.NamespaceVersion.Clone() as string;
                    this.StaticNodeIdTypes = template.StaticNodeIdTypes == null ? null : template.StaticNodeIdTypes.Clone() as IdType[];
                    this.StaticNumericNodeIdRange = template.StaticNumericNodeIdRange == null ? null : template.StaticNumericNodeIdRange.Clone() as string[];
                    this.StaticStringNodeIdPattern = template.StaticStringNodeIdPattern == null ? null : template.StaticStringNodeIdPattern.Clone() as string;
                }
			}
			#endregion

			#region Public Properties
			/// <summary>
			/// Gets or sets the ConfigurationVersion value.
			/// </summary>
            [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
			public uint? ConfigurationVersion
			{
				get { return m_ConfigurationVersion;  }

				set 
				{ 
					this.SetField(ref m_ConfigurationVersion, value, "ConfigurationVersion");
				}
			}

			/// <summary>
			/// Gets or sets the DefaultAccessRestrictions value.
			/// </summary>
            [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
			public AccessRestrictionType? DefaultAccessRestrictions
			{
				get { return m_DefaultAccessRestrictions;  }

				set 
				{ 
					this.SetField(ref m_DefaultAccessRestrictions, value, "DefaultAccessRestrictions");
				}
			}

			/// <summary>
			/// Gets or sets the DefaultRolePermissions value.
			/// </summary>
            [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
			public RolePermissionType[] DefaultRolePermissions
			{
				get { return m_DefaultRolePermissions;  }

				set 
				{ 
					this.SetField(ref m_DefaultRolePermissions, value, "DefaultRolePermissions");
				}
			}

			/// <summary>
			/// Gets or sets the DefaultUserRolePermissions value.
			/// </summary>
            [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
			public RolePermissionType[] DefaultUserRolePermissions
			{
				get { return m_DefaultUserRolePermissions;  }

				set 
				{ 
					this.SetField(ref m_DefaultUserRolePermissions, value, "DefaultUserRolePermissions");
				}
			}

			/// <summary>
			/// Gets or sets the IsNamespaceSubset value.
			/// </summary>
            [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
			public bool IsNamespaceSubset
			{
				get { return m_IsNamespaceSubset;  }

				set 
				{ 
					this.SetField(ref m_IsNamespaceSubset, value, "IsNamespaceSubset");
				}
			}

			/// <summary>
			/// Gets or sets the ModelVersion value.
			/// </summary>
            [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
			public string ModelVersion
			{
				get { return m_ModelVersion;  }

				set 
				{ 
					this.SetField(ref m_ModelVersion, value, "ModelVersion");
				}
			}

			/// <summary>
			/// Gets or sets the NamespaceFile value.
			/// </summary>
            [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
			public AddressSpaceFileModel NamespaceFile
			{
				get;
				set;
			}

			/// <summary>
			/// Gets or sets the NamespacePublicationDate value.
			/// </summary>
            [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
			public DateTime NamespacePublicationDate
			{
				get { return m_NamespacePublicationDate;  }

				set 
				{ 
					this.SetField(ref m_NamespacePublicationDate, value, "NamespacePublicationDate");
				}
			}

			/// <summary>
			/// Gets or sets the NamespaceUri value.
			/// </summary>
            [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
			public string NamespaceUri
			{
				get { return m_NamespaceUri;  }

				set 
				{ 
					this.SetField(ref m_NamespaceUri, value, "NamespaceUri");
				}
			}

			/// <summary>
			/// Gets or sets the NamespaceVersion value.
			/// </summary>
            [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
			public string NamespaceVersion
			{
				get { return m_NamespaceVersion;  }

				set 
				{ 
					this.SetField(ref m_NamespaceVersion, value, "NamespaceVersion");
				}
			}

			/// <summary>
			/// Gets or sets the StaticNodeIdTypes value.
			/// </summary>
            [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
			public IdType[] StaticNodeIdTypes
			{
				get { return m_StaticNodeIdTypes;  }

				set 
				{ 
					this.SetField(ref m_StaticNodeIdTypes, value, "StaticNodeIdTypes");
				}
			}

			/// <summary>
			/// Gets or sets the StaticNumericNodeIdRange value.
			/// </summary>
            [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
			public string[] StaticNumericNodeIdRange
			{
				get { return m_StaticNumericNodeIdRange;  }

				set 
				{ 
					this.SetField(ref m_StaticNumericNodeIdRange, value, "StaticNumericNodeIdRange");
				}
			}

			/// <summary>
			/// Gets or sets the StaticStringNodeIdPattern value.
			/// </summary>
            [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
			public string StaticStringNodeIdPattern
			{
				get { return m_StaticStringNodeIdPattern;  }

				set 
				{ 
					this.SetField(ref m_StaticStringNodeIdPattern, value, "StaticStringNodeIdPattern");
				}
			}
			#endregion

			#region Private Fields
            /// <summary>
            /// Set only by the ServerManager constructor. The copy and default constructors leave
            /// it null.
            /// </summary>
            private readonly ServerManager m_server;
            private NamespaceMetadataModel m_model;
			private uint? m_ConfigurationVersion;
			private AccessRestrictionType? m_DefaultAccessRestrictions;
			private RolePermissionType[] m_DefaultRolePermissions;
			private RolePermissionType[] m_DefaultUserRolePermissions;
			private bool m_IsNamespaceSubset;
			private string m_ModelVersion;
			private DateTime m_NamespacePublicationDate;
			private string m_NamespaceUri;
			private string m_NamespaceVersion;
			private IdType[] m_StaticNodeIdTypes;
			private string[] m_StaticNumericNodeIdRange;
			private string m_StaticStringNodeIdPattern;
			#endregion

            #region Constructors
            /// <summary>
            /// A constructor only for NamespaceMetadataModel that stores a reference to the ServerManager for later usage
            /// </summary>
            /// <param name="server">The reference to the server manager that stores the configuration</param>
            public NamespaceMetadataModel(ServerManager server) : this()
            {
                // Without a server reference, DefaultUserRolePermissions always reads as an empty
                // value, because the getter cannot resolve roles.
                m_server = server;
            }
            #endregion

            #region Model mapping
            /// <summary>
            /// Builds the mapping handle for a namespace metadata instance. A null is returned when
            /// the instance is not a NamespaceMetadataModel.
            /// </summary>
            public override ModelHandle GetModelHandle(StringTable namespaceUris, object instance)
            {
                // The instance being mapped is cached in a field, and the getter delegate later
                // reads DefaultRolePermissions from it, not from this object. If GetModelHandle is
                // called again with another instance, later reads use that newer instance.
                m_model = instance as NamespaceMetadataModel;
                if (m_model == null)
                {
                    return null;
                }

                ModelHandle handle = ModelMapper.GetModelHandle(namespaceUris, m_model);
                if (handle != null && handle.Mappings.Count > 0)
                {
                    foreach (ModelMapping mapping in handle.Mappings)
                    {
                        // Only the direct child DefaultUserRolePermissions is rerouted to the
                        // per-caller getter. All other mappings keep the default value handling
                        // from ModelMapper.
                        if (mapping.BrowsePath.Length == 1 && mapping.BrowsePath[0] == (QualifiedName)"DefaultUserRolePermissions")
                        {
                            mapping.MappingData = new Delegate[] { new ModelMappingGetValueHandler(GetDefaultUserRolePermissions) };
                        }
                    }
                }
                return handle;
            }
            #endregion

            #region Private Members
            /// <summary>
            /// Resolves DefaultUserRolePermissions per caller: it returns only those
            /// DefaultRolePermissions entries whose RoleId maps, through the server's effective
            /// role configurations, to a role whose Id is one of the request's RoleIds. Example:
            /// the caller has role ids {3, 7}, and the defaults hold entries for roles resolving to
            /// ids 3 and 5, so only the entry for 3 is returned.
            /// </summary>
            private DataValue GetDefaultUserRolePermissions(IMapperContext context)
            {
                RequestContext requestContext = context as RequestContext;

                // A non-request context, missing defaults or a model built without a ServerManager
                // yields a value with timestamps and no payload rather than an empty array, so the
                // value reads as null, not as "no permissions".
                if (requestContext == null || m_model.DefaultRolePermissions == null || m_server == null)
                {
                    return new DataValue() { SourceTimestamp = DateTime.UtcNow, ServerTimestamp = DateTime.UtcNow};
                }

                List<RolePermissionType> rolePermissions = new List<RolePermissionType>();
                // The outer loop runs over the caller's roles and the inner loop stops at the
                // first matching default entry, so each caller role contributes at most one entry.
                // If two caller role ids resolve to the same entry, that entry is added twice.
                foreach (uint requestRoleId in requestContext.RoleIds)
                {
                    foreach (RolePermissionType rolePermissionType in m_model.DefaultRolePermissions)
                    {
                        RoleModel roleModel;
                        // A default entry whose RoleId is not in EffectiveRoleConfigurations is
                        // skipped silently instead of failing the read.
                        if (m_server.EffectiveRoleConfigurations.TryGetValue(rolePermissionType.RoleId, out roleModel) &&
                            roleModel.Id == requestRoleId)
                        {
                            rolePermissions.Add(rolePermissionType);
                            break;
                        }
                    }
                }
                // The list is wrapped as an ExtensionObject array, so an empty match set still
                // produces an empty array and not a null value.
                return new DataValue()
                {
                    WrappedValue = new Variant(rolePermissions, TypeInfo.Arrays.ExtensionObject),
                    SourceTimestamp = DateTime.UtcNow,
                    ServerTimestamp = DateTime.UtcNow
                };
            }
            #endregion
        }

        /// <summary>
        /// The model for the RoleType defined in CoreNodeSet.xml
        /// </summary>
        [UaTypeDefinition(NodeId = 15620, NamespaceUri = Namespaces.OpcUa)]
        public class RoleModel : BaseObjectModel, IRoleMethods, IMethodDispatcher
        {
            #region Constructors
            /// <summary>
            /// A default constructor for the data type.
            /// </summary>
            public RoleModel() : this(null, null)
            {
            }

            /// <summary>
            /// Copies an existing instance.
            /// </summary>
            /// <param name="template">The template to create the new instance from.</param>
            /// <param name="dummy">Use null for this parameter.</param>
            public RoleModel(RoleModel template, DummyArgument dummy = null) : base(template)
            {
                if (template != null)
                {
                    if (template.Applications != null)
                    {
                        Applications = template.Applications.Clone() as string[];
                    }
                    if (template.ApplicationsExclude != null)
                    {
                        ApplicationsExclude = template.ApplicationsExclude;
                    }
                    if (template.CustomConfiguration != null)
                    {
                        CustomConfiguration = template.CustomConfiguration;
                    }
                    if (template.Endpoints != null)
                    {
                        Endpoints = template.Endpoints.Clone() as EndpointType[];
                    }
                    if (template.EndpointsExclude != null)
                    {
                        this.EndpointsExclude = template.EndpointsExclude;
                    }
                    this.Identities = template.Identities == null ? null : template.Identities.Clone() as IdentityMappingRuleType[];
                }
            }
            #endregion

            #region Public Properties
            /// <summary>
            /// Gets or sets the Applications value.
            /// </summary>
            [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
            public string[] Applications
            {
                get { return m_Applications; }

                set
                {
                    this.SetField(ref m_Applications, value, "Applications");
                }
            }

            /// <summary>
            /// Gets or sets the ApplicationsExclude value.
            /// </summary>
            [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
            public bool? ApplicationsExclude
            {
                get { return m_ApplicationsExclude; }

                set
                {
                    this.SetField(ref m_ApplicationsExclude, value, "ApplicationsExclude");
                }
            }

            /// <summary>
            /// Gets or sets the CustomConfiguration value.
            /// </summary>
            [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
            public bool? CustomConfiguration
            {
                get { return m_CustomConfiguration; }

                set
                {
                    this.SetField(ref m_CustomConfiguration, value, "CustomConfiguration");
                }
            }

            /// <summary>
            /// Gets or sets the Endpoints value.
            /// </summary>
            [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
            public EndpointType[] Endpoints
            {
                get { return m_Endpoints; }

                set
                {
                    this.SetField(ref m_Endpoints, value, "Endpoints");
                }
            }

            /// <summary>
            /// Gets or sets the EndpointsExclude value.
            /// </summary>
            [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
            public bool? EndpointsExclude
            {
                get { return m_EndpointsExclude; }

                set
                {
                    this.SetField(ref m_EndpointsExclude, value, "EndpointsExclude");
                }
            }

            /// <summary>
            /// Gets or sets the Identities value.
            /// </summary>
            [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
            public IdentityMappingRuleType[] Identities
            {
                get { return m_Identities; }

                set
                {
                    this.SetField(ref m_Identities, value, "Identities");
                }
            }

            /// <summary>
            /// Gets or sets UA representation of Role
            /// </summary>
            public RoleType RoleType { get; set; }

            /// <summary>
            /// A reference to the ServerManager
            /// </summary>
            public ServerManager ServerManager { get; set; }

            /// <summary>
            /// Gets the id of this model
            /// </summary>
            public uint Id { get; internal set; }
            #endregion

            #region Private Fields
            private string[] m_Applications;
            private bool? m_ApplicationsExclude;
            private bool? m_CustomConfiguration;
            private EndpointType[] m_Endpoints;
            private bool? m_EndpointsExclude;
            private IdentityMappingRuleType[] m_Identities;
            #endregion

            #region IRoleMethods Members

            /// <summary>
            /// Adds an empty application entry to the applications field in the the Role
            /// </summary>
            /// <param name="context">The context of the method call.</param>
            /// <param name="model">The model instance the method is being called on.</param>
            /// <param name="ApplicationUri"> An to an application certificate issued to the Administrator.</param>
            public StatusCode AddApplication(
                UaServer.RequestContext context,
                RoleModel model,
                System.String ApplicationUri)
            {
                // A MaxApplicationsPerRole of 0 means no limit. The equality check rejects the add
                // only when the count is exactly at the limit, so a list that is already over the
                // limit is not blocked here. Example: with a limit of 4 and 4 entries, the add
                // fails; with 5 entries, it proceeds.
                if (ServerManager.RoleConfigurations.MaxApplicationsPerRole != 0 &&
                    model.Applications != null && ServerManager.RoleConfigurations.MaxApplicationsPerRole == model.Applications.Length)
                {
                    return new StatusCode(StatusCodes.BadResourceUnavailable);
                }
                // Add new application
                string[] applications = model.Applications;
                // Duplicates are rejected before growing the array, so the same URI cannot appear
                // twice. The comparison is ordinal string equality, so URIs that differ only in
                // case count as distinct.
                if (applications != null) // double check that application is not already there
                {
                    foreach (string app in applications)
                    {
                        if (app == ApplicationUri)
                        {
                            return new StatusCode(StatusCodes.BadAlreadyExists);
                        }
                    }
                }
                if (applications == null)
                {
                    applications = new string[1];
                }
                else
                {
                    // A resized copy is built instead of changing model.Applications in place. The
                    // model is only updated after the save succeeds, and on failure the old array
                    // stays untouched.
                    Array.Resize(ref applications, applications.Length + 1);
                }
                applications[applications.Length - 1] = ApplicationUri;

                // The outcome of the save decides the returned status, and the model only changes
                // on Good.
                return PersistApplications(model, applications);
            }

            /// <summary>
            /// Adds an empty endpoint entry to the Endpoints field in the Role.
            /// </summary>
            /// <param name="context">The context of the method call.</param>
            /// <param name="model">The model instance the method is being called on.</param>
            /// <param name="Endpoint"> An empty value of Endpoint to indicate the addition of a new row in a table. </param>
            public StatusCode AddEndpoint(
                UaServer.RequestContext context,
                RoleModel model,
                EndpointType Endpoint)
            {
                if (ServerManager.RoleConfigurations.MaxEndpointsPerRole != 0 &&
                    model.Endpoints != null && ServerManager.RoleConfigurations.MaxEndpointsPerRole == model.Endpoints.Length)
                {
                    return new StatusCode(StatusCodes.BadResourceUnavailable);
                }
                // A malformed absolute URL is reported as an argument error through an exception,
                // not as a status code. This check runs after the limit check, so a full role
                // reports BadResourceUnavailable even for an invalid URL.
                if (!Uri.IsWellFormedUriString(Endpoint.EndpointUrl, UriKind.Absolute))
                {
                    throw new MethodCallArgumentException("Endpoint", "EndpointUrl is not a valid URI");
                }
                EndpointType[] endpoints = model.Endpoints;
                if (endpoints != null)
                {
                    foreach (EndpointType endpoint in endpoints)
                    {
                        // Duplicate detection uses IsEqual, so it follows that type's equality
                        // rules and not reference identity.
                        if (endpoint.IsEqual(Endpoint))
                        {
                            return new StatusCode(StatusCodes.BadAlreadyExists);
                        }
                    }
                }
                if (endpoints == null)
                {
                    endpoints = new EndpointType[1];
                }
                else
                {
                    Array.Resize(ref endpoints, endpoints.Length + 1);
                }
                endpoints[endpoints.Length - 1] = Endpoint;
                return PersistEndpoints(model, endpoints);
            }

            /// <summary>
            /// Adds an empty identity rule to the Identities field in the Role.
            /// </summary>
            /// <param name="context">The context of the method call.</param>
            /// <param name="model">The model instance the method is being called on.</param>
            /// <param name="Rule"> An empty value of IdentityMappingRule to indicate the addition of a new row in a table.</param>
            public StatusCode AddIdentity(
                UaServer.RequestContext context,
                RoleModel model,
                IdentityMappingRuleType Rule)
            {
                // This has the same limit semantics as applications: 0 means unlimited, and only
                // an exact match with the limit is rejected.
                if (ServerManager.RoleConfigurations.MaxIdentitiesPerRole != 0 &&
                model.Identities != null && ServerManager.RoleConfigurations.MaxIdentitiesPerRole == model.Identities.Length)
                {
                    return new StatusCode(StatusCodes.BadResourceUnavailable);
                }
                IdentityMappingRuleType[] identities = model.Identities;
                if (identities != null)
                {
                    foreach (IdentityMappingRuleType Identity in identities)
                    {
                        if (Identity.IsEqual(Rule))
                        {
                            return new StatusCode(StatusCodes.BadAlreadyExists);
                        }
                    }
                }
                // ConfigureAdmin and SecurityAdmin roles refuse Anonymous identity rules. This
                // check comes after the duplicate check, so an existing anonymous rule on an admin
                // role reports BadAlreadyExists first.
                if (this.IsAdminRole() && Rule.CriteriaType == IdentityCriteriaType.Anonymous)
                {
                    return new StatusCode(StatusCodes.BadRequestNotAllowed);
                }
                if (identities == null)
                {
                    identities = new IdentityMappingRuleType[1];
                }
                else
                {
                    Array.Resize(ref identities, identities.Length + 1);
                }
                identities[identities.Length - 1] = Rule;
                return PersistIdentities(model, identities);
            }

            /// <summary>
            /// Removes an application entry from the Applications field in this Role.
            /// </summary>
            /// <param name="context">The context of the method call.</param>
            /// <param name="model">The model instance the method is being called on.</param>
            /// <param name="ApplicationUri"> An to an application certificate issued to the Administrator.</param>
            public StatusCode RemoveApplication(
                UaServer.RequestContext context,
                RoleModel model,
                System.String ApplicationUri)
            {
                string[] applications = model.Applications;
                if (applications == null)
                {
                    return new StatusCode(StatusCodes.BadNotFound);
                }

                // Find index of what is to be removed
                int removeIndex = -1;
                // The loop does not break, so when duplicates exist the last matching index is the
                // one removed, and only that one occurrence goes.
                for (int i = 0; i < applications.Length; i++)
                {
                    if (applications[i] == ApplicationUri)
                    {
                        removeIndex = i;
                    }
                }

                // Check for not found
                if (removeIndex == -1)
                {
                    return new StatusCode(StatusCodes.BadNotFound);
                }

                // Remove it and rebuild new applications array
                List<string> tempApps = new List<string>(applications);
                // Removing the final entry leaves an empty array, not null. Later adds then resize
                // from length 0.
                tempApps.RemoveAt(removeIndex);
                applications = tempApps.ToArray();

                return PersistApplications(model, applications);
            }

            /// <summary>
            /// Removes a specified Endpoint entry in an Endpoint table.
            /// </summary>
            /// <param name="context">The context of the method call.</param>
            /// <param name="model">The model instance the method is being called on.</param>
            /// <param name="Endpoint"> The Endpoint to remove from the table. </param>
            public StatusCode RemoveEndpoint(
                UaServer.RequestContext context,
                RoleModel model,
                EndpointType Endpoint)
            {
                EndpointType[] endpoints = model.Endpoints;
                if (endpoints == null)
                {
                    return new StatusCode(StatusCodes.BadNotFound);
                }
                int removeIndex = -1;
                // Matching uses IsEqual, and the last match wins because the loop continues after
                // finding one.
                for (int i = 0; i < endpoints.Length; i++)
                {
                    if (endpoints[i].IsEqual(Endpoint))
                    {
                        removeIndex = i;
                    }
                }

                if (removeIndex == -1)
                {
                    return new StatusCode(StatusCodes.BadNotFound);
                }
                List<EndpointType> tempEndpoints = new List<EndpointType>(endpoints);
                tempEndpoints.RemoveAt(removeIndex);
                endpoints = tempEndpoints.ToArray();
                return PersistEndpoints(model, endpoints);
            }

            /// <summary>
            /// Removes a rule entry from the Identities field in this Role.
            /// </summary>
            /// <param name="context">The context of the method call.</param>
            /// <param name="model">The model instance the method is being called on.</param>
            /// <param name="Rule"> The IdentityMappingRule to remove from the table.</param>
            public StatusCode RemoveIdentity(
                UaServer.RequestContext context,
                RoleModel model,
                IdentityMappingRuleType Rule)
            {
                IdentityMappingRuleType[] identities = model.Identities;
                if (identities == null)
                {
                    return new StatusCode(StatusCodes.BadNotFound);
                }

                // Find index of what is to be removed
                int removeIndex = -1;
                // Matching uses IsEqual, and the last match wins because the loop continues after
                // finding one.
                for (int i = 0; i < identities.Length; i++)
                {
                    if (identities[i].IsEqual(Rule))
                    {
                        removeIndex = i;
                    }
                }

                // Check for not found
                if (removeIndex == -1)
                {
                    return new StatusCode(StatusCodes.BadNotFound);
                }

                // Remove it and rebuild new identities array
                List<IdentityMappingRuleType> tempIds = new List<IdentityMappingRuleType>(identities);
                tempIds.RemoveAt(removeIndex);
                identities = tempIds.ToArray();

                return PersistIdentities(model, identities);
            }
            #endregion

            /// <summary>
            /// A method that indicates if the role is ConfigureAdmin or SecurityAdmin, which is special regarding the usage of Anonymous identity
            /// </summary>
            protected virtual bool IsAdminRole()
            {
                if (RoleType != null)
                {
                    // RoleType.NodeId is parsed on every call, so a value that cannot be parsed
                    // surfaces here when identities are added.
                    NodeId roleNode = NodeId.Parse(RoleType.NodeId);
                    return roleNode == ObjectIds.WellKnownRole_ConfigureAdmin || roleNode == ObjectIds.WellKnownRole_SecurityAdmin;
                }
                return false;
            }

            #region Private Methods
            /// <summary>
            /// Turns every failure of PersistRoleConfigurations into a status code, so callers can
            /// roll back instead of propagating an exception. A StatusException keeps its own code,
            /// and anything else becomes BadUnexpectedError carrying the exception.
            /// </summary>
            private StatusCode TryPersistConfiguration()
            {
                try
                {
                    ServerManager.PersistRoleConfigurations();
                    return StatusCodes.Good;
                }
                catch (StatusException e)
                {
                    return e.StatusCode;
                }
                catch (Exception e)
                {
                    return new StatusCode(e, StatusCodes.BadUnexpectedError, "Unexpected error on PersistRoleConfigurations.");
                }
            }

            private StatusCode PersistApplications(RoleModel model, string[] applications)
            {
                // With no RoleType there is nothing to persist into, so the call fails before any
                // state is touched.
                if (this.RoleType == null)
                {
                    return new StatusCode(StatusCodes.BadConfigurationError);
                }
                // The old array and mode are captured before mutating, because the configuration
                // has to be changed first for the save to write the new values.
                string[] oldApplications = this.RoleType.Applications;
                Mode oldMode = this.RoleType.ApplicationsMode;
                this.RoleType.Applications = applications;
                // A non-empty edit switches a Default mode to Include so that the saved list takes
                // effect. Any other existing mode, such as Exclude, is kept.
                if (this.RoleType.ApplicationsMode == Mode.Default)
                {
                    this.RoleType.ApplicationsMode = Mode.Include;
                }
                StatusCode result = TryPersistConfiguration();
                if (result.IsGood())
                {
                    model.Applications = applications;
                }
                else
                {
                    // On failure, both the list and the mode are restored, so the in-memory
                    // configuration matches the last successful save again. The model was never
                    // changed.
                    this.RoleType.Applications = oldApplications;
                    this.RoleType.ApplicationsMode = oldMode;
                }
                return result;
            }

            private StatusCode PersistEndpoints(RoleModel model, EndpointType[] endpoints)
            {
                if (this.RoleType == null)
                {
                    return new StatusCode(StatusCodes.BadConfigurationError);
                }
                // The old endpoints are kept in their schema form. SetEndpoints converts the model
                // form, and restoring assigns the captured schema array directly.
                UaSchema.EndpointType[] oldEndpoints = this.RoleType.Endpoints;
                Mode oldMode = this.RoleType.EndpointsMode;
                this.RoleType.SetEndpoints(endpoints);
                if (this.RoleType.EndpointsMode == Mode.Default)
                {
                    this.RoleType.EndpointsMode = Mode.Include;
                }
                StatusCode result = TryPersistConfiguration();
                if (result.IsGood())
                {
                    model.Endpoints = endpoints;
                }
                else
                {
                    this.RoleType.Endpoints = oldEndpoints;
                    this.RoleType.EndpointsMode = oldMode;
                }
                return result;
            }

            private StatusCode PersistIdentities(RoleModel model, IdentityMappingRuleType[] identities)
            {
                if (this.RoleType == null)
                {
                    return new StatusCode(StatusCodes.BadConfigurationError);
                }
                // Identities have no mode to restore, so only the previous rule array is captured
                // for rollback.
                IdentityType[] oldIdentities = this.RoleType.Identities;
                this.RoleType.SetIdentities(identities);
                StatusCode result = TryPersistConfiguration();
                if (result.IsGood())
                {
                    model.Identities = identities;
                }
                else
                {
                    this.RoleType.Identities = oldIdentities;
                }
                return result;
            }
            #endregion

            #region IMethodDispatcher Members

            /// <summary>
            /// Finds the dispatcher that handles methods for this object.
            /// </summary>
            /// <param name="context">The context.</param>
            /// <param name="objectId">The object id.</param>
            /// <param name="methodId">The method id.</param>
            /// <returns>The dispatcher.</returns>
            public virtual CallMethodEventHandler GetMethodDispatcher(
                RequestContext context,
                NodeId objectId,
                NodeId methodId)
            {
                return DispatchMethod;
            }

            /// <summary>
            /// Finds the dispatcher that handles methods for this object.
            /// </summary>
            /// <param name="context">The context.</param>
            /// <param name="objectId">The object id.</param>
            /// <param name="methodId">The method id.</param>
            /// <returns>The dispatcher.</returns>
            public virtual CallAsyncMethodEventHandler GetAsyncMethodDispatcher(
               RequestContext context,
               NodeId objectId,
               NodeId methodId)
            {
                return DispatchMethodAsync;
            }

            /// <summary>
            /// Called when a method call request arrives.
            /// </summary>
            /// <param name="context">The context.</param>
            /// <param name="methodHandle">The method handle.</param>
            /// <param name="inputArguments">The input arguments.</param>
            /// <param name="inputArgumentResults">The input argument results.</param>
            /// <param name="outputArguments">The output arguments.</param>
            /// <returns></returns>
            /// <exception cref="NormeTra.UaBase.StatusException"></exception>
            /// <exception cref="NormeTra.UaServer.MethodCallArgumentException"></exception>
            public virtual StatusCode DispatchMethod(
                RequestContext context,
                MethodHandle methodHandle,
                IList<Variant> inputArguments,
                List<StatusCode> inputArgumentResults,
                List<Variant> outputArguments)
            {
                // An external IRoleMethods implementation takes precedence. Otherwise this model
                // handles the calls itself, which makes the null check after it unreachable in
                // practice.
                IRoleMethods methods = this.RoleMethods;

                if (methods == null)
                {
                    methods = this;
                }

                if (methods == null)
                {
                    return StatusCodes.BadUserAccessDenied;
                }

                if (methodHandle.MethodDeclarationId == MethodIds.RoleType_AddApplication)
                {
                    // A null argument is passed on as a null URI and not as an empty string. Every
                    // branch reads inputArguments[0] without checking the count.
                    StatusCode errorId = methods.AddApplication(context, this, (inputArguments[0].IsNull)?null:inputArguments[0].ToString());
                    if (errorId.IsBad()) { return errorId; }

                    return errorId;
                }

                if (methodHandle.MethodDeclarationId == MethodIds.RoleType_AddEndpoint)
                {
                    // A non-matching argument falls back to a fresh EndpointType. Its empty URL is
                    // then rejected by the URI check in AddEndpoint.
                    StatusCode errorId = methods.AddEndpoint(context, this, inputArguments[0].GetValue<EndpointType>(new EndpointType()));
                    if (errorId.IsBad()) { return errorId; }

                    return errorId;
                }

                if (methodHandle.MethodDeclarationId == MethodIds.RoleType_AddIdentity)
                {
                    StatusCode errorId = methods.AddIdentity(context, this, inputArguments[0].GetValue<IdentityMappingRuleType>(new IdentityMappingRuleType()));
                    if (errorId.IsBad()) { return errorId; }

                    return errorId;
                }

                if (methodHandle.MethodDeclarationId == MethodIds.RoleType_RemoveApplication)
                {
                    StatusCode errorId = methods.RemoveApplication(context, this, (inputArguments[0].IsNull)?null:inputArguments[0].ToString());
                    if (errorId.IsBad()) { return errorId; }

                    return errorId;
                }

                if (methodHandle.MethodDeclarationId == MethodIds.RoleType_RemoveEndpoint)
                {
                    StatusCode errorId = methods.RemoveEndpoint(context, this, inputArguments[0].GetValue<EndpointType>(new EndpointType()));
                    if (errorId.IsBad()) { return errorId; }

                    return errorId;
                }

                if (methodHandle.MethodDeclarationId == MethodIds.RoleType_RemoveIdentity)
                {
                    StatusCode errorId = methods.RemoveIdentity(context, this, inputArguments[0].GetValue<IdentityMappingRuleType>(new IdentityMappingRuleType()));
                    if (errorId.IsBad()) { return errorId; }
                    return errorId;
                }

                // A method id not listed for RoleType gets BadMethodInvalid.
                return StatusCodes.BadMethodInvalid;
            }
            /// <summary>
            /// Gets or sets the methods for this object.
            /// </summary>
            public IRoleMethods RoleMethods
            {
                get;
                set;
            }
            /// <summary>
            /// The implementation for the asynchronous IRoleMethods Members
            /// </summary>
            public IRoleAsyncMethods RoleAsyncMethods
            {
                get;
                set;
            }

            /// <summary>
            /// Called asynchronously when a method call request arrives.
            /// </summary>
            /// <param name="context">The context.</param>
            /// <param name="methodHandle">The method handle.</param>
            /// <param name="inputArguments">The input arguments.</param>
            /// <returns></returns>
            public virtual async Task<CallMethodResult> DispatchMethodAsync(
                RequestContext context,
                MethodHandle methodHandle,
                IList<Variant> inputArguments)
            {
                // The async path only works when RoleAsyncMethods is set or a subclass implements
                // IRoleAsyncMethods. Otherwise every call returns BadNotImplemented, even though
                // the synchronous methods exist.
                IRoleAsyncMethods methods = this.RoleAsyncMethods ?? this as IRoleAsyncMethods;
                StatusCodeCollection inputArgumentResults = new StatusCodeCollection();
                VariantCollection outputArguments = new VariantCollection();
                StatusCode error;

                if (methods == null)
                {
                    error = StatusCodes.BadNotImplemented;
                }
                else if (methodHandle.MethodDeclarationId == MethodIds.RoleType_AddApplication)
                {
                    error = await methods.AddApplicationAsync(context, this, (inputArguments[0].IsNull) ? null : inputArguments[0].ToString(), context.CancellationToken).ConfigureAwait(false);
                }
                else if (methodHandle.MethodDeclarationId == MethodIds.RoleType_AddEndpoint)
                {
                    error = await methods.AddEndpointAsync(context, this, inputArguments[0].GetValue<EndpointType>(new EndpointType()), context.CancellationToken).ConfigureAwait(false);
                }
                else if (methodHandle.MethodDeclarationId == MethodIds.RoleType_AddIdentity)
                {
                    error = await methods.AddIdentityAsync(context, this, inputArguments[0].GetValue<IdentityMappingRuleType>(new IdentityMappingRuleType()), context.CancellationToken).ConfigureAwait(false);
                }
                else if (methodHandle.MethodDeclarationId == MethodIds.RoleType_RemoveApplication)
                {
                    error = await methods.RemoveApplicationAsync(context, this, (inputArguments[0].IsNull) ? null : inputArguments[0].ToString(), context.CancellationToken).ConfigureAwait(false);
                }
                else if (methodHandle.MethodDeclarationId == MethodIds.RoleType_RemoveEndpoint)
                {
                    error = await methods.RemoveEndpointAsync(context, this, inputArguments[0].GetValue<EndpointType>(new EndpointType()), context.CancellationToken).ConfigureAwait(false);
                }
                else if (methodHandle.MethodDeclarationId == MethodIds.RoleType_RemoveIdentity)
                {
                    error = await methods.RemoveIdentityAsync(context, this, inputArguments[0].GetValue<IdentityMappingRuleType>(new IdentityMappingRuleType()), context.CancellationToken).ConfigureAwait(false);
                }
                else
                {
                    error = StatusCodes.BadMethodInvalid;
                }

                // Input argument results and outputs are always empty, because no RoleType method
                // returns outputs or per-argument errors here.
                return new CallMethodResult()
                { StatusCode = error, InputArgumentResults = inputArgumentResults, OutputArguments = outputArguments };
            }
            #endregion
        }
        #endregion
    }
}
