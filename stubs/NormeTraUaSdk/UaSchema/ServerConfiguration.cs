// Stand-in for the server part of the OPC UA SDK's configuration schema (NormeTra.UaSchema):
// base addresses, security profiles, server, user identity, subscription, history and redundancy
// settings, installation settings and the configuration extensions a server application keeps.
using System;
using System.Collections.Generic;

namespace NormeTra.UaSchema
{

    /// <summary>The bounds a client may set the trace settings to at run time.</summary>
    public class OnlineTraceConfiguration
    {
        /// <summary>
        /// Models a server application's configuration as plain settable classes, several with
        /// fixed defaults such as the subscription, session and trace limits. ConfigurationInMemory
        /// does not hold ServerSettings and SubscriptionSettings in fields; it keeps them in a
        /// dictionary keyed by the type argument of Set and Get. Assigning either property is
        /// therefore the same as calling Set with that type, and assigning null removes the entry,
        /// so a later Get gives null. Set and Get both lock that dictionary, so one instance can be
        /// read and written from several threads. The name passed to Set is not stored; only the
        /// type keys an entry, so a second Set of the same type replaces the first.
        /// </summary>
        public uint MaxEntriesPerLogMinimum { get; set; } = 1000;
        public uint MaxEntriesPerLogMaximum { get; set; } = 1000000;
        public byte MaxLogFileBackupsMaximum { get; set; } = 100;
    }

    /// <summary>How a role's application or endpoint list applies: not at all, as the only ones admitted, or as the ones kept out.</summary>
    public enum Mode { None = 0, Include = 1, Exclude = 2, Fixed = 3, Default = 4 }

    public class EndpointType
    {
        public string EndpointUrl { get; set; }
        public NormeTra.UaBase.MessageSecurityMode SecurityMode { get; set; }
        public string SecurityPolicyUri { get; set; }
        public string TransportProfileUri { get; set; }
    }

    public class IdentityType
    {
        public int CriteriaType { get; set; }
        public string Criteria { get; set; }
    }

    /// <summary>A role of the role configuration file: its identities, applications and endpoints.</summary>
    public class RoleType
    {
        public string Name { get; set; }
        public string NodeId { get; set; }
        public bool CustomConfiguration { get; set; }
        public bool DisableOnlineConfiguration { get; set; }
        public bool IgnorePermissions { get; set; }
        public Mode ApplicationsMode { get; set; }
        public Mode EndpointsMode { get; set; }
        public IdentityType[] Identities { get; set; }
        public string[] Applications { get; set; }
        public EndpointType[] Endpoints { get; set; }
    }

    /// <summary>The role configuration file's content.</summary>
    public class RoleConfigurations
    {
        public string[] NamespaceTable { get; set; }
        public RoleType[] Roles { get; set; }
        public bool EnableOnlineConfiguration { get; set; }
        public uint MaxIdentitiesPerRole { get; set; }
        public uint MaxApplicationsPerRole { get; set; }
        public uint MaxEndpointsPerRole { get; set; }
        [System.Xml.Serialization.XmlIgnore] public string FilePath { get; set; }
    }

    public class ListOfBaseAddresses : List<string> { }

    public class SecurityProfile
    {
        public string ProfileUri { get; set; }
        public bool Enabled { get; set; } = true;
    }

    public class ListOfSecurityProfiles : List<SecurityProfile> { }

    public class DiscoveryRegistrationSettings
    {
        public bool Enabled { get; set; }
        public string Url { get; set; }
        public int RegistrationInterval { get; set; } = 30000;
        public bool DisableRegisterServer2 { get; set; }
    }

    /// <summary>A text in one locale.</summary>
    public class LocalizedDescriptionText
    {
        public string Locale { get; set; }
        public string Text { get; set; }
    }

    public class UserManagementSettings
    {
        public string FilePath { get; set; }
        public uint MaxUsers { get; set; }
        public uint MinPasswordLength { get; set; }
        public uint MaxPasswordLength { get; set; }
        public uint PasswordOptions { get; set; }
        /// <summary>Free-text password rules shown to clients, one text per locale.</summary>
        public LocalizedDescriptionText[] PasswordRestrictions { get; set; }
        public bool DisableOnlineConfiguration { get; set; }
    }

    public class UserIdentitySettings
    {
        public bool EnableAnonymous { get; set; } = true;
        public bool EnableUserName { get; set; }
        public bool EnableCertificate { get; set; }
        public bool DisableUserCertificateTrustListOnlineConfiguration { get; set; }
        public string UserTrustedCertificateStore { get; set; }
        public string UserIssuerCertificateStore { get; set; }
        public string UserRejectedCertificateStore { get; set; }
        public CertificateCheckSettings UserCertificateCheckSettings { get; set; }
        public UserManagementSettings UserManagement { get; set; }
    }

    public class RedundancyCapabilities
    {
        public NormeTra.UaBase.RedundancySupport RedundancySupport { get; set; }
        public string[] AlternativeServerList { get; set; }
    }

    public class HistoryCapabilities
    {
        public bool AccessHistoryDataCapability { get; set; }
        public bool AccessHistoryEventsCapability { get; set; }
        public uint MaxReturnDataValues { get; set; }
        public uint MaxReturnEventValues { get; set; }
        public bool InsertDataCapability { get; set; }
        public bool ReplaceDataCapability { get; set; }
        public bool UpdateDataCapability { get; set; }
        public bool DeleteRawCapability { get; set; }
        public bool DeleteAtTimeCapability { get; set; }
        public bool InsertEventCapability { get; set; }
        public bool ReplaceEventCapability { get; set; }
        public bool UpdateEventCapability { get; set; }
        public bool DeleteEventCapability { get; set; }
        public bool InsertAnnotationCapability { get; set; }
        public bool ServerTimestampSupported { get; set; }
    }

    public class ServerSettings
    {
        public string ProductUri { get; set; }
        public string ProductName { get; set; }
        public string ManufacturerName { get; set; }
        public string SoftwareVersion { get; set; }
        public string BuildNumber { get; set; }
        public DateTime BuildDate { get; set; }
        public bool IsAuditActivated { get; set; }
        public string[] AvailableLocaleIds { get; set; }
        public string[] AvailableServerProfiles { get; set; }
        public string[] Capabilities { get; set; }
        public uint[] SupportedPollingIntervals { get; set; }
        public bool DisableUseLeafCertificateOnlyForSignature { get; set; }
        public bool AllowDepreciatedPolicies { get; set; }
        public DiscoveryRegistrationSettings DiscoveryRegistration { get; set; }
        public string RoleConfigurationsFilePath { get; set; }
        public RedundancyCapabilities RedundancyCapabilities { get; set; }
        public HistoryCapabilities HistoryCapabilities { get; set; }
        public UserIdentitySettings UserIdentity { get; set; }
        public bool DisableNodeManagementServices { get; set; }
        public bool DisableQueryServices { get; set; }
        public PubSubSettings PublishSubscribe { get; set; }
    }

    /// <summary>The server's PubSub: the file its configuration is kept in.</summary>
    public class PubSubSettings
    {
        public string ConfigurationFile { get; set; }
        /// <summary>Publisher id of datagram connections; zero until one has been generated and saved.</summary>
        public ulong DefaultDatagramPublisherId { get; set; }
        public uint MaxPubSubConnections { get; set; }
        public uint MaxWriterGroups { get; set; }
        public uint MaxReaderGroups { get; set; }
        public uint MaxDataSetWriters { get; set; }
        public uint MaxDataSetReaders { get; set; }
        public uint MaxFieldsPerDataSet { get; set; }
        public uint MaxSecurityGroups { get; set; }
        public uint MaxPublishedDataSets { get; set; }
    }

    public class SubscriptionSettings
    {
        public uint MaxSubscriptionCount { get; set; } = 1000;
        public uint MaxNotificationsPerPublish { get; set; } = 10000;
        public uint MinPublishingInterval { get; set; } = 50;
        public uint MaxPublishingInterval { get; set; } = 3600000;
        public uint MaxMonitoredItemCount { get; set; }
        public uint MaxDataValueQueueSize { get; set; }
    }

    public class SessionLimitSettings
    {
        public uint MaxSessionCount { get; set; } = 100;
        public uint MaxSessionTimeout { get; set; } = 3600000;
        public uint MinSessionTimeout { get; set; } = 10000;
    }

    public class InstallationSettings
    {
        public bool GenerateCertificateIfNone { get; set; }
        public bool DeleteCertificateOnUninstall { get; set; }
    }

    /// <summary>Who may access a node (from a NodeSet file): user and group names with their access.</summary>
    public class NodeAccessInfo
    {
        public NodeAccessEntry[] User { get; set; }
        public NodeAccessEntry[] Group { get; set; }
        public uint Others { get; set; }
    }

    public class NodeAccessEntry
    {
        public string Name { get; set; }
        public uint AccessMask { get; set; }
    }

    public partial class ConfigurationInMemory
    {
        private readonly Dictionary<Type, object> m_extensions = new Dictionary<Type, object>();

        public ListOfBaseAddresses BaseAddresses { get; set; }
        public ListOfSecurityProfiles SecurityProfiles { get; set; }
        public ServerSettings ServerSettings { get => Get<ServerSettings>(); set => Set(value, null); }
        public SubscriptionSettings SubscriptionSettings { get => Get<SubscriptionSettings>(); set => Set(value, null); }

        /// <summary>Stores a configuration extension (one per type); the name is kept for files that name their extensions.</summary>
        public void Set<T>(T extension, string name) where T : class
        {
            lock (m_extensions)
            {
                if (extension == null) m_extensions.Remove(typeof(T));
                else m_extensions[typeof(T)] = extension;
            }
        }

        public T Get<T>() where T : class
        {
            lock (m_extensions) return m_extensions.TryGetValue(typeof(T), out var value) ? (T)value : null;
        }
    }
}

namespace NormeTra.UaBase
{
    public enum RedundancySupport { None = 0, Cold = 1, Warm = 2, Hot = 3, Transparent = 4, HotAndMirrored = 5 }
}
