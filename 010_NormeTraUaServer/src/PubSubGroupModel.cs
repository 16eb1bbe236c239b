using System;
using System.Collections;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using System.Linq;
using System.Xml.Serialization;
using NormeTra.UaBase;

namespace NormeTra.UaServer
{
    #region PubSubGroupModel Class
    #if (!OPCUA_EXCLUDE_PubSubGroupModel)
    /// <summary>
    /// An in-memory representation of the PubSubGroupType ObjectType.
    /// </summary>
    [UaTypeDefinition(NodeId = 14232, NamespaceUri = "http://opcfoundation.org/UA/")]
    [SuppressMessage("Microsoft.Naming", "CA1724:TypeNamesShouldNotMatchNamespaces", Justification = "Need to use type name from design.")]
    public class PubSubGroupModel : BaseObjectModel
    {
        #region Public Members
        #region Common Attribute Values

        /// <summary>
        /// Gets or sets the node id of the instance.
        /// </summary>
        [UaInstanceDeclarationAttribute(AttributeId = NormeTra.UaBase.Attributes.NodeId, IsAttribute = true)]
        public new NodeId NodeId { get; set; }

        /// <summary>
        /// The child browse name for the instance.
        /// </summary>
        public string Name { get; }

        /// <summary>
        /// The full path of the group, consisting of the parent path and the name.
        /// </summary>
        internal IEnumerable<string> FullPath => m_fullPath;
        #endregion
        #endregion

        #region Public Properties
        #region Common Properties

        /// <summary>
        /// Gets or sets the connection that contains this group.
        /// </summary>
        public IPubSubConnection Connection
        {
            get { return m_connection; }
            set { SetField(ref m_connection, value, nameof(Connection)); }
        }

        /// <summary>
        /// Whether the security group can be used. The security group can only be used, if the connection
        /// is enabled and the security mode is not NONE.
        /// </summary>
        public bool CanUseSecurityGroups => m_connection.CanUseSecurityGroups;
        #endregion

        #region Derived Properties

        /// <summary>
        /// Gets the <see cref="IPubSubSecurityGroup"/>.
        /// </summary>
        private protected IPubSubSecurityGroup SecurityGroup => m_securityGroup;
        #endregion
        #endregion

        #region Internal Members

        /// <summary>
        /// Initializes the instance.
        /// </summary>
        internal PubSubGroupModel(IPubSubConnection connection,
            string parentPath,
            PubSubGroupDataType configuration,
            IPubSubSecurityGroupProvider securityProvider)
        {
            if (connection == null) throw new ArgumentNullException(nameof(connection));
            if (configuration == null) throw new ArgumentNullException(nameof(configuration));
            if (securityProvider == null) throw new ArgumentNullException(nameof(securityProvider));

            if (configuration.SecurityMode == MessageSecurityMode.Invalid)
            {
                throw new StatusException(StatusCodes.BadConfigurationError, "The security mode must not be invalid.");
            }

            m_connection = connection;
            m_securityProvider = securityProvider;

            Name = configuration.Name;
            m_fullPath = new [] { parentPath, Name };
            GroupProperties = configuration.GroupProperties?.ToArray();
            MaxNetworkMessageSize = configuration.MaxNetworkMessageSize;
            SecurityGroupId = configuration.SecurityGroupId;
            SecurityKeyServices = configuration.SecurityKeyServices?.ToArray();
            SecurityMode = configuration.SecurityMode;

            if (SecurityMode != MessageSecurityMode.None)
            {
                m_securityGroup = m_securityProvider.GetSecurityGroup(SecurityKeyServices, SecurityGroupId);
            }

            Status = new PubSubStatusModel();
        }

        /// <summary>
        /// Updates the dynamic (and also the static) parts, after the configuration has been changed.
        /// </summary>
        /// <param name="configuration">The new configuration data.</param>
        /// <returns>A positive status, in case of success. An error status otherwise.</returns>
        internal StatusCode Update(PubSubGroupDataType configuration)
        {
            GroupProperties = configuration.GroupProperties?.ToArray();
            MaxNetworkMessageSize = configuration.MaxNetworkMessageSize;

            if (configuration.SecurityMode != MessageSecurityMode.Invalid)
            {
                SecurityMode = configuration.SecurityMode;
                var securityKeyServices = configuration.SecurityKeyServices?.ToArray();

                if ((m_securityGroup == null) == (SecurityMode != MessageSecurityMode.None) ||
                    configuration.SecurityGroupId != SecurityGroupId ||
                    !TypeUtils.IsEqual(securityKeyServices, SecurityKeyServices))
                {
                    SecurityGroupId = configuration.SecurityGroupId;
                    SecurityKeyServices = securityKeyServices;

                    if (SecurityMode != MessageSecurityMode.None && SecurityMode != MessageSecurityMode.Invalid)
                    {
                        m_securityGroup = m_securityProvider.GetSecurityGroup(SecurityKeyServices, SecurityGroupId);
                    }
                    else
                    {
                        m_securityGroup = null;
                    }
                }
            }
            else
            {
                SecurityMode = MessageSecurityMode.Invalid;
                SecurityGroupId = null;
                SecurityKeyServices = null;
                m_securityGroup = null;
            }

            return StatusCodes.Good;
        }

        /// <summary>
        /// Enters the configuring state, in which no pub-sub element exists.
        /// </summary>
        internal void EnterConfiguringState()
        {
            Status.IsConfiguring = true;
        }

        /// <summary>
        /// Leaves the configuring state, in which connections may be created and destroyed.
        /// This function must be called after every child of this group is fully initialized.
        /// </summary>
        internal void LeaveConfiguringState()
        {
            Status.IsConfiguring = false;
        }
        #endregion

        #region Constructors

        /// <summary>
        /// Initializes the instance.
        /// </summary>
        public PubSubGroupModel() : this(null)
        {
        }

        /// <summary>
        /// Initializes the instance from a template / copy.
        /// </summary>
        /// <param name="template">The template.</param>
        /// <param name="dummy">A dummy value to avoid constructor ambiguity.</param>
        /// <remarks>
        /// When a template is specified all properties in the template are copied.
        /// If a typical object is being created the template typically contains the default values
        /// for the Object. This includes all of the children which must also be created as objects
        /// and not as references.
        /// </remarks>
        public PubSubGroupModel(PubSubGroupModel template, DummyArgument dummy = null) : base(template)
        {
            if (template == null)
            {
                Status = new PubSubStatusModel();
                return;
            }

            this.GroupProperties = (NormeTra.UaBase.KeyValuePair[])((template.GroupProperties == null) ? null : (template.GroupProperties.Clone()));
            this.MaxNetworkMessageSize = template.MaxNetworkMessageSize;
            this.SecurityGroupId = (string)((template.SecurityGroupId == null) ? null : template.SecurityGroupId.Clone());
            this.SecurityKeyServices = (EndpointDescription[])((template.SecurityKeyServices == null) ? null : (template.SecurityKeyServices.Clone()));
            this.SecurityMode = template.SecurityMode;

            Status = new PubSubStatusModel(template.Status);
        }
        #endregion

        #region Public Properties

        /// <summary>
        /// Gets or sets the GroupProperties.
        /// </summary>
        /// <value>The GroupProperties.</value>
        [UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
        public NormeTra.UaBase.KeyValuePair[] GroupProperties
        {
            get => m_GroupProperties;
            set => SetField(ref m_GroupProperties, value, nameof(GroupProperties));
        }

        /// <summary>
        /// Gets or sets the MaxNetworkMessageSize.
        /// </summary>
        /// <value>The MaxNetworkMessageSize.</value>
        [UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
        public uint MaxNetworkMessageSize
        {
            get => m_MaxNetworkMessageSize;
            set => SetField(ref m_MaxNetworkMessageSize, value, nameof(MaxNetworkMessageSize));
        }

        /// <summary>
        /// Gets or sets the SecurityGroupId.
        /// </summary>
        /// <value>The SecurityGroupId.</value>
        [UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
        public string SecurityGroupId
        {
            get => m_SecurityGroupId;
            set => SetField(ref m_SecurityGroupId, value, nameof(SecurityGroupId));
        }

        /// <summary>
        /// Gets or sets the SecurityKeyServices.
        /// </summary>
        /// <value>The SecurityKeyServices.</value>
        [UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
        public EndpointDescription[] SecurityKeyServices
        {
            get => m_SecurityKeyServices;
            set => SetField(ref m_SecurityKeyServices, value, nameof(SecurityKeyServices));
        }

        /// <summary>
        /// Gets or sets the SecurityMode.
        /// </summary>
        /// <value>The SecurityMode.</value>
        [UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
        public MessageSecurityMode SecurityMode
        {
            get => m_SecurityMode;
            set => SetField(ref m_SecurityMode, value, nameof(SecurityMode));
        }

        /// <summary>
        /// Gets or sets the Status.
        /// </summary>
        /// <value>The Status.</value>
        [UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
        public PubSubStatusModel Status { get; set; }
        #endregion

        #region Private Fields

        private readonly string[] m_fullPath;
        private readonly IPubSubSecurityGroupProvider m_securityProvider;
        private IPubSubSecurityGroup m_securityGroup;
        private IPubSubConnection m_connection;
        private NormeTra.UaBase.KeyValuePair[] m_GroupProperties;
        private uint m_MaxNetworkMessageSize;
        private string m_SecurityGroupId;
        private EndpointDescription[] m_SecurityKeyServices;
        private MessageSecurityMode m_SecurityMode;
        #endregion
    }
    #endif
    #endregion
}
