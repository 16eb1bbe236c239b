// Stand-in for the OPC UA SDK base's generated structures and enumerations of the standard
// (PubSub configuration, roles, user management, trust lists, diagnostics, LLDP): plain data
// holders with the fields the specification names.
using System;
using System.Collections.Generic;

namespace NormeTra.UaBase
{
    /// <summary>
    /// Mirrors the OPC UA standard types as plain property bags: PubSub configuration parts, role
    /// and identity rules, trust lists, diagnostics, model-change records, node id constants and
    /// flag enums. Each item's Clone uses MemberwiseClone, so a copy shares its nested objects,
    /// arrays and collections with its source. The typed collections turn a null array into a null
    /// collection and back, and clone element by element through TypeUtils.Clone. Validate returns
    /// quietly when the metadata or its field list is null, and throws BadConfigurationError for a
    /// null field, an empty name or a repeated name. GetReferences yields one reference per
    /// configuration element, each with the caller's mask combined with that element's kind. The
    /// order is published data sets first, then each connection followed by its writer groups (each
    /// with its writers) and its reader groups (each with its readers), and finally subscribed data
    /// sets, security groups and push targets.
    /// </summary>
    public class ConfigurationVersionDataType : ICloneable
    {
        public uint MajorVersion { get; set; }
        public uint MinorVersion { get; set; }
        public virtual object Clone() => MemberwiseClone();
    }
    public class KeyValuePair : ICloneable
    {
        public QualifiedName Key { get; set; }
        public Variant Value { get; set; }
        public virtual object Clone() => MemberwiseClone();
    }
    public class FieldMetaData : ICloneable
    {
        public string Name { get; set; }
        public LocalizedText Description { get; set; }
        public DataSetFieldFlags FieldFlags { get; set; }
        public byte BuiltInType { get; set; }
        public NodeId DataType { get; set; }
        public int ValueRank { get; set; }
        public uint[] ArrayDimensions { get; set; }
        public uint MaxStringLength { get; set; }
        public Guid DataSetFieldId { get; set; }
        public KeyValuePairCollection Properties { get; set; }
        public virtual object Clone() => MemberwiseClone();
    }
    public class DataTypeSchemaHeader : ICloneable
    {
        public string[] Namespaces { get; set; }
        public StructureDescription[] StructureDataTypes { get; set; }
        public EnumDescription[] EnumDataTypes { get; set; }
        public SimpleTypeDescription[] SimpleDataTypes { get; set; }
        public virtual object Clone() => MemberwiseClone();
    }
    public class StructureDescription : ICloneable
    {
        public NodeId DataTypeId { get; set; }
        public QualifiedName Name { get; set; }
        public StructureDefinition StructureDefinition { get; set; }
        public virtual object Clone() => MemberwiseClone();
    }
    public class EnumDescription : ICloneable
    {
        public NodeId DataTypeId { get; set; }
        public QualifiedName Name { get; set; }
        public EnumDefinition EnumDefinition { get; set; }
        public byte BuiltInType { get; set; }
        public virtual object Clone() => MemberwiseClone();
    }
    public class SimpleTypeDescription : ICloneable
    {
        public NodeId DataTypeId { get; set; }
        public QualifiedName Name { get; set; }
        public NodeId BaseDataType { get; set; }
        public byte BuiltInType { get; set; }
        public virtual object Clone() => MemberwiseClone();
    }
    public class EnumField : EnumValueType
    {
        public string Name { get; set; }
    }
    public class EnumValueType : ICloneable, IEncodeable
    {
        public ExpandedNodeId TypeId => new ExpandedNodeId(7594u);
        public ExpandedNodeId BinaryEncodingId => new ExpandedNodeId(8251u);
        public ExpandedNodeId XmlEncodingId => new ExpandedNodeId(7616u);
        public long Value { get; set; }
        public LocalizedText DisplayName { get; set; }
        public LocalizedText Description { get; set; }
        public virtual object Clone() => MemberwiseClone();
    }
    public class EnumDefinition : DataTypeDefinition
    {
        public EnumField[] Fields { get; set; }
    }
    public class DataSetMetaDataType : DataTypeSchemaHeader
    {
        public string Name { get; set; }
        public LocalizedText Description { get; set; }
        public FieldMetaDataCollection Fields { get; set; }
        public Guid DataSetClassId { get; set; }
        public ConfigurationVersionDataType ConfigurationVersion { get; set; }
    }
    public class PublishedDataSetDataType : ICloneable
    {
        public string Name { get; set; }
        public string[] DataSetFolder { get; set; }
        public DataSetMetaDataType DataSetMetaData { get; set; }
        public KeyValuePairCollection ExtensionFields { get; set; }
        public PublishedDataSetSourceDataType DataSetSource { get; set; }
        public virtual object Clone() => MemberwiseClone();
    }
    public class PublishedDataSetSourceDataType : ICloneable
    {
        public virtual object Clone() => MemberwiseClone();
    }
    public class PublishedVariableDataType : ICloneable
    {
        public NodeId PublishedVariable { get; set; }
        public uint AttributeId { get; set; }
        public double SamplingIntervalHint { get; set; }
        public uint DeadbandType { get; set; }
        public double DeadbandValue { get; set; }
        public string IndexRange { get; set; }
        public Variant SubstituteValue { get; set; }
        public QualifiedName[] MetaDataProperties { get; set; }
        public virtual object Clone() => MemberwiseClone();
    }
    public class PublishedDataItemsDataType : PublishedDataSetSourceDataType
    {
        public PublishedVariableDataTypeCollection PublishedData { get; set; }
    }
    public class PublishedEventsDataType : PublishedDataSetSourceDataType
    {
        public NodeId EventNotifier { get; set; }
        public SimpleAttributeOperand[] SelectedFields { get; set; }
        public ContentFilter Filter { get; set; }
    }
    public class PublishedDataSetCustomSourceDataType : PublishedDataSetSourceDataType
    {
        public bool CyclicDataSet { get; set; }
    }
    public class NetworkAddressDataType : ICloneable
    {
        public string NetworkInterface { get; set; }
        public virtual object Clone() => MemberwiseClone();
    }
    public class NetworkAddressUrlDataType : NetworkAddressDataType
    {
        public string Url { get; set; }
    }
    public class ConnectionTransportDataType : ICloneable
    {
        public virtual object Clone() => MemberwiseClone();
    }
    public class DatagramConnectionTransportDataType : ConnectionTransportDataType
    {
        public NetworkAddressDataType DiscoveryAddress { get; set; }
    }
    public class BrokerConnectionTransportDataType : ConnectionTransportDataType
    {
        public string ResourceUri { get; set; }
        public string AuthenticationProfileUri { get; set; }
    }
    public class WriterGroupTransportDataType : ICloneable
    {
        public virtual object Clone() => MemberwiseClone();
    }
    public class DatagramWriterGroupTransportDataType : WriterGroupTransportDataType
    {
        public byte MessageRepeatCount { get; set; }
        public double MessageRepeatDelay { get; set; }
    }
    public class BrokerWriterGroupTransportDataType : WriterGroupTransportDataType
    {
        public string QueueName { get; set; }
        public string ResourceUri { get; set; }
        public string AuthenticationProfileUri { get; set; }
        public BrokerTransportQualityOfService RequestedDeliveryGuarantee { get; set; }
    }
    public class WriterGroupMessageDataType : ICloneable
    {
        public virtual object Clone() => MemberwiseClone();
    }
    public class UadpWriterGroupMessageDataType : WriterGroupMessageDataType
    {
        public uint GroupVersion { get; set; }
        public DataSetOrderingType DataSetOrdering { get; set; }
        public UadpNetworkMessageContentMask NetworkMessageContentMask { get; set; }
        public double SamplingOffset { get; set; }
        public double[] PublishingOffset { get; set; }
    }
    public class JsonWriterGroupMessageDataType : WriterGroupMessageDataType
    {
        public JsonNetworkMessageContentMask NetworkMessageContentMask { get; set; }
    }
    public class ReaderGroupTransportDataType : ICloneable
    {
        public virtual object Clone() => MemberwiseClone();
    }
    public class ReaderGroupMessageDataType : ICloneable
    {
        public virtual object Clone() => MemberwiseClone();
    }
    public class DataSetWriterTransportDataType : ICloneable
    {
        public virtual object Clone() => MemberwiseClone();
    }
    public class BrokerDataSetWriterTransportDataType : DataSetWriterTransportDataType
    {
        public string QueueName { get; set; }
        public string ResourceUri { get; set; }
        public string AuthenticationProfileUri { get; set; }
        public BrokerTransportQualityOfService RequestedDeliveryGuarantee { get; set; }
        public string MetaDataQueueName { get; set; }
        public double MetaDataUpdateTime { get; set; }
    }
    public class DataSetWriterMessageDataType : ICloneable
    {
        public virtual object Clone() => MemberwiseClone();
    }
    public class UadpDataSetWriterMessageDataType : DataSetWriterMessageDataType
    {
        public UadpDataSetMessageContentMask DataSetMessageContentMask { get; set; }
        public ushort ConfiguredSize { get; set; }
        public ushort NetworkMessageNumber { get; set; }
        public ushort DataSetOffset { get; set; }
    }
    public class JsonDataSetWriterMessageDataType : DataSetWriterMessageDataType
    {
        public JsonDataSetMessageContentMask DataSetMessageContentMask { get; set; }
    }
    public class DataSetReaderTransportDataType : ICloneable
    {
        public virtual object Clone() => MemberwiseClone();
    }
    public class BrokerDataSetReaderTransportDataType : DataSetReaderTransportDataType
    {
        public string QueueName { get; set; }
        public string ResourceUri { get; set; }
        public string AuthenticationProfileUri { get; set; }
        public BrokerTransportQualityOfService RequestedDeliveryGuarantee { get; set; }
        public string MetaDataQueueName { get; set; }
    }
    public class DataSetReaderMessageDataType : ICloneable
    {
        public virtual object Clone() => MemberwiseClone();
    }
    public class UadpDataSetReaderMessageDataType : DataSetReaderMessageDataType
    {
        public uint GroupVersion { get; set; }
        public ushort NetworkMessageNumber { get; set; }
        public ushort DataSetOffset { get; set; }
        public Guid DataSetClassId { get; set; }
        public UadpNetworkMessageContentMask NetworkMessageContentMask { get; set; }
        public UadpDataSetMessageContentMask DataSetMessageContentMask { get; set; }
        public double PublishingInterval { get; set; }
        public double ReceiveOffset { get; set; }
        public double ProcessingOffset { get; set; }
    }
    public class JsonDataSetReaderMessageDataType : DataSetReaderMessageDataType
    {
        public JsonNetworkMessageContentMask NetworkMessageContentMask { get; set; }
        public JsonDataSetMessageContentMask DataSetMessageContentMask { get; set; }
    }
    public class DataSetWriterDataType : ICloneable
    {
        public string Name { get; set; }
        public bool Enabled { get; set; }
        public ushort DataSetWriterId { get; set; }
        public DataSetFieldContentMask DataSetFieldContentMask { get; set; }
        public uint KeyFrameCount { get; set; }
        public string DataSetName { get; set; }
        public KeyValuePairCollection DataSetWriterProperties { get; set; }
        public DataSetWriterTransportDataType TransportSettings { get; set; }
        public DataSetWriterMessageDataType MessageSettings { get; set; }
        public virtual object Clone() => MemberwiseClone();
    }
    public class PubSubGroupDataType : ICloneable
    {
        public string Name { get; set; }
        public bool Enabled { get; set; }
        public MessageSecurityMode SecurityMode { get; set; }
        public string SecurityGroupId { get; set; }
        public EndpointDescriptionCollection SecurityKeyServices { get; set; }
        public uint MaxNetworkMessageSize { get; set; }
        public KeyValuePairCollection GroupProperties { get; set; }
        public virtual object Clone() => MemberwiseClone();
    }
    public class WriterGroupDataType : PubSubGroupDataType
    {
        public ushort WriterGroupId { get; set; }
        public double PublishingInterval { get; set; }
        public double KeepAliveTime { get; set; }
        public byte Priority { get; set; }
        public string[] LocaleIds { get; set; }
        public string HeaderLayoutUri { get; set; }
        public WriterGroupTransportDataType TransportSettings { get; set; }
        public WriterGroupMessageDataType MessageSettings { get; set; }
        public DataSetWriterDataTypeCollection DataSetWriters { get; set; }
    }
    public class SubscribedDataSetDataType : ICloneable
    {
        public virtual object Clone() => MemberwiseClone();
    }
    public class TargetVariablesDataType : SubscribedDataSetDataType
    {
        public FieldTargetDataTypeCollection TargetVariables { get; set; }
    }
    public class SubscribedDataSetMirrorDataType : SubscribedDataSetDataType
    {
        public string ParentNodeName { get; set; }
        public RolePermissionTypeCollection RolePermissions { get; set; }
    }
    public class FieldTargetDataType : ICloneable
    {
        public Guid DataSetFieldId { get; set; }
        public string ReceiverIndexRange { get; set; }
        public NodeId TargetNodeId { get; set; }
        public uint AttributeId { get; set; }
        public string WriteIndexRange { get; set; }
        public OverrideValueHandling OverrideValueHandling { get; set; }
        public Variant OverrideValue { get; set; }
        public virtual object Clone() => MemberwiseClone();
    }
    public class DataSetReaderDataType : ICloneable
    {
        public string Name { get; set; }
        public bool Enabled { get; set; }
        public Variant PublisherId { get; set; }
        public ushort WriterGroupId { get; set; }
        public ushort DataSetWriterId { get; set; }
        public DataSetMetaDataType DataSetMetaData { get; set; }
        public DataSetFieldContentMask DataSetFieldContentMask { get; set; }
        public double MessageReceiveTimeout { get; set; }
        public uint KeyFrameCount { get; set; }
        public string HeaderLayoutUri { get; set; }
        public MessageSecurityMode SecurityMode { get; set; }
        public string SecurityGroupId { get; set; }
        public EndpointDescriptionCollection SecurityKeyServices { get; set; }
        public KeyValuePairCollection DataSetReaderProperties { get; set; }
        public DataSetReaderTransportDataType TransportSettings { get; set; }
        public DataSetReaderMessageDataType MessageSettings { get; set; }
        public SubscribedDataSetDataType SubscribedDataSet { get; set; }
        public virtual object Clone() => MemberwiseClone();
    }
    public class ReaderGroupDataType : PubSubGroupDataType
    {
        public ReaderGroupTransportDataType TransportSettings { get; set; }
        public ReaderGroupMessageDataType MessageSettings { get; set; }
        public DataSetReaderDataTypeCollection DataSetReaders { get; set; }
    }
    public class PubSubConnectionDataType : ICloneable
    {
        public string Name { get; set; }
        public bool Enabled { get; set; }
        public Variant PublisherId { get; set; }
        public string TransportProfileUri { get; set; }
        public NetworkAddressDataType Address { get; set; }
        public KeyValuePairCollection ConnectionProperties { get; set; }
        public ConnectionTransportDataType TransportSettings { get; set; }
        public WriterGroupDataTypeCollection WriterGroups { get; set; }
        public ReaderGroupDataTypeCollection ReaderGroups { get; set; }
        public virtual object Clone() => MemberwiseClone();
    }
    public class StandaloneSubscribedDataSetDataType : ICloneable
    {
        public string Name { get; set; }
        public string[] DataSetFolder { get; set; }
        public DataSetMetaDataType DataSetMetaData { get; set; }
        public SubscribedDataSetDataType SubscribedDataSet { get; set; }
        public virtual object Clone() => MemberwiseClone();
    }
    public class SecurityGroupDataType : ICloneable
    {
        public string Name { get; set; }
        public StringCollection SecurityGroupFolder { get; set; }
        public double KeyLifetime { get; set; }
        public string SecurityPolicyUri { get; set; }
        public uint MaxFutureKeyCount { get; set; }
        public uint MaxPastKeyCount { get; set; }
        public string SecurityGroupId { get; set; }
        public RolePermissionTypeCollection RolePermissions { get; set; }
        public KeyValuePairCollection GroupProperties { get; set; }
        public virtual object Clone() => MemberwiseClone();
    }
    public class PubSubKeyPushTargetDataType : ICloneable
    {
        public string ApplicationUri { get; set; }
        public string[] PushTargetFolder { get; set; }
        public string EndpointUrl { get; set; }
        public string SecurityPolicyUri { get; set; }
        public UserTokenPolicy UserTokenType { get; set; }
        public ushort RequestedKeyCount { get; set; }
        public double RetryInterval { get; set; }
        public KeyValuePairCollection PushTargetProperties { get; set; }
        public string[] SecurityGroups { get; set; }
        public virtual object Clone() => MemberwiseClone();
    }
    public class PubSubConfigurationDataType : ICloneable
    {
        public PublishedDataSetDataTypeCollection PublishedDataSets { get; set; }
        public PubSubConnectionDataTypeCollection Connections { get; set; }
        public bool Enabled { get; set; }
        public virtual object Clone() => MemberwiseClone();
    }
    public class PubSubConfiguration2DataType : PubSubConfigurationDataType
    {
        public StandaloneSubscribedDataSetDataTypeCollection SubscribedDataSets { get; set; }
        public DataSetMetaDataTypeCollection DataSetClasses { get; set; }
        public EndpointDescriptionCollection DefaultSecurityKeyServices { get; set; }
        public SecurityGroupDataTypeCollection SecurityGroups { get; set; }
        public PubSubKeyPushTargetDataTypeCollection PubSubKeyPushTargets { get; set; }
        public uint ConfigurationVersion { get; set; }
        public KeyValuePairCollection ConfigurationProperties { get; set; }
    }
    public class PubSubConfigurationRefDataType : ICloneable
    {
        public PubSubConfigurationRefMask ConfigurationMask { get; set; }
        public ushort ElementIndex { get; set; }
        public ushort ConnectionIndex { get; set; }
        public ushort GroupIndex { get; set; }
        public virtual object Clone() => MemberwiseClone();
    }
    public class PubSubConfigurationValueDataType : ICloneable
    {
        public PubSubConfigurationRefDataType ConfigurationElement { get; set; }
        public string Name { get; set; }
        public Variant Identifier { get; set; }
        public virtual object Clone() => MemberwiseClone();
    }
    public class RolePermissionType : ICloneable
    {
        public bool IsEqual(object other) => TypeUtils.IsEqual(this, other);
        public NodeId RoleId { get; set; }
        public PermissionTypeDataType Permissions { get; set; }
        public virtual object Clone() => MemberwiseClone();
    }
    public class IdentityMappingRuleType : ICloneable
    {
        public bool IsEqual(object other) => TypeUtils.IsEqual(this, other);
        public IdentityCriteriaType CriteriaType { get; set; }
        public string Criteria { get; set; }
        public virtual object Clone() => MemberwiseClone();
    }
    public class EndpointType : ICloneable
    {
        public bool IsEqual(object other) => TypeUtils.IsEqual(this, other);
        public string EndpointUrl { get; set; }
        public MessageSecurityMode SecurityMode { get; set; }
        public string SecurityPolicyUri { get; set; }
        public string TransportProfileUri { get; set; }
        public virtual object Clone() => MemberwiseClone();
    }
    public class UserManagementDataType : ICloneable
    {
        public string UserName { get; set; }
        public UserConfigurationMask UserConfiguration { get; set; }
        public string Description { get; set; }
        public virtual object Clone() => MemberwiseClone();
    }
    public class TrustListDataType : ICloneable
    {
        public uint SpecifiedLists { get; set; }
        public ByteStringCollection TrustedCertificates { get; set; } = new ByteStringCollection();
        public ByteStringCollection TrustedCrls { get; set; } = new ByteStringCollection();
        public ByteStringCollection IssuerCertificates { get; set; } = new ByteStringCollection();
        public ByteStringCollection IssuerCrls { get; set; } = new ByteStringCollection();
        public virtual object Clone() => MemberwiseClone();
    }
    public class AliasNameDataType : ICloneable
    {
        public QualifiedName AliasName { get; set; }
        public ExpandedNodeId[] ReferencedNodes { get; set; }
        public virtual object Clone() => MemberwiseClone();
    }
    public class TimeZoneDataType : ICloneable
    {
        public short Offset { get; set; }
        public bool DaylightSavingInOffset { get; set; }
        public virtual object Clone() => MemberwiseClone();
    }
    public class UnsignedRationalNumber : ICloneable
    {
        public uint Numerator { get; set; }
        public uint Denominator { get; set; }
        public virtual object Clone() => MemberwiseClone();
    }
    public class ServerDiagnosticsSummaryDataType : ICloneable
    {
        public uint ServerViewCount { get; set; }
        public uint CurrentSessionCount { get; set; }
        public uint CumulatedSessionCount { get; set; }
        public uint SecurityRejectedSessionCount { get; set; }
        public uint RejectedSessionCount { get; set; }
        public uint SessionTimeoutCount { get; set; }
        public uint SessionAbortCount { get; set; }
        public uint CurrentSubscriptionCount { get; set; }
        public uint CumulatedSubscriptionCount { get; set; }
        public uint PublishingIntervalCount { get; set; }
        public uint SecurityRejectedRequestsCount { get; set; }
        public uint RejectedRequestsCount { get; set; }
        public virtual object Clone() => MemberwiseClone();
    }
    public class SamplingIntervalDiagnosticsDataType : ICloneable
    {
        public double SamplingInterval { get; set; }
        public uint MonitoredItemCount { get; set; }
        public uint MaxMonitoredItemCount { get; set; }
        public uint DisabledMonitoredItemCount { get; set; }
        public virtual object Clone() => MemberwiseClone();
    }
    public class SubscriptionDiagnosticsDataType : ICloneable
    {
        public NodeId SessionId { get; set; }
        public uint SubscriptionId { get; set; }
        public byte Priority { get; set; }
        public double PublishingInterval { get; set; }
        public uint MaxKeepAliveCount { get; set; }
        public uint MaxLifetimeCount { get; set; }
        public uint MaxNotificationsPerPublish { get; set; }
        public bool PublishingEnabled { get; set; }
        public uint ModifyCount { get; set; }
        public uint EnableCount { get; set; }
        public uint DisableCount { get; set; }
        public uint RepublishRequestCount { get; set; }
        public uint RepublishMessageRequestCount { get; set; }
        public uint RepublishMessageCount { get; set; }
        public uint TransferRequestCount { get; set; }
        public uint TransferredToAltClientCount { get; set; }
        public uint TransferredToSameClientCount { get; set; }
        public uint PublishRequestCount { get; set; }
        public uint DataChangeNotificationsCount { get; set; }
        public uint EventNotificationsCount { get; set; }
        public uint NotificationsCount { get; set; }
        public uint LatePublishRequestCount { get; set; }
        public uint CurrentKeepAliveCount { get; set; }
        public uint CurrentLifetimeCount { get; set; }
        public uint UnacknowledgedMessageCount { get; set; }
        public uint DiscardedMessageCount { get; set; }
        public uint MonitoredItemCount { get; set; }
        public uint DisabledMonitoredItemCount { get; set; }
        public uint MonitoringQueueOverflowCount { get; set; }
        public uint NextSequenceNumber { get; set; }
        public uint EventQueueOverFlowCount { get; set; }
        public virtual object Clone() => MemberwiseClone();
    }
    public class SessionDiagnosticsDataType : ICloneable
    {
        public NodeId SessionId { get; set; }
        public string SessionName { get; set; }
        public ApplicationDescription ClientDescription { get; set; }
        public string ServerUri { get; set; }
        public string EndpointUrl { get; set; }
        public string[] LocaleIds { get; set; }
        public double ActualSessionTimeout { get; set; }
        public uint MaxResponseMessageSize { get; set; }
        public DateTime ClientConnectionTime { get; set; }
        public DateTime ClientLastContactTime { get; set; }
        public uint CurrentSubscriptionsCount { get; set; }
        public uint CurrentMonitoredItemsCount { get; set; }
        public uint CurrentPublishRequestsInQueue { get; set; }
        public virtual object Clone() => MemberwiseClone();
    }
    public class Argument : ICloneable
    {
        public string Name { get; set; }
        public NodeId DataType { get; set; }
        public int ValueRank { get; set; }
        public uint[] ArrayDimensions { get; set; }
        public LocalizedText Description { get; set; }
        public virtual object Clone() => MemberwiseClone();
    }
    [Flags] public enum DataSetFieldFlags : ushort { None = 0, PromotedField = 1 }
    [Flags] public enum DataSetFieldContentMask : uint { None = 0, StatusCode = 1, SourceTimestamp = 2, ServerTimestamp = 4, SourcePicoSeconds = 8, ServerPicoSeconds = 16, RawData = 32 }
    [Flags] public enum JsonNetworkMessageContentMask : uint { None = 0, NetworkMessageHeader = 1, DataSetMessageHeader = 2, SingleDataSetMessage = 4, PublisherId = 8, DataSetClassId = 16, ReplyTo = 32, WriterGroupName = 64 }
    [Flags] public enum JsonDataSetMessageContentMask : uint { None = 0, DataSetWriterId = 1, MetaDataVersion = 2, SequenceNumber = 4, Timestamp = 8, Status = 16, MessageType = 32, DataSetWriterName = 64, FieldEncoding1 = 128, PublisherId = 256, WriterGroupName = 512, MinorVersion = 1024 }
    [Flags] public enum UadpNetworkMessageContentMask : uint { None = 0, PublisherId = 1, GroupHeader = 2, WriterGroupId = 4, GroupVersion = 8, NetworkMessageNumber = 16, SequenceNumber = 32, PayloadHeader = 64, Timestamp = 128, PicoSeconds = 256, DataSetClassId = 512, PromotedFields = 1024 }
    [Flags] public enum UadpDataSetMessageContentMask : uint { None = 0, Timestamp = 1, PicoSeconds = 2, Status = 4, MajorVersion = 8, MinorVersion = 16, SequenceNumber = 32 }
    public enum DataSetOrderingType : int { Undefined = 0, AscendingWriterId = 1, AscendingWriterIdSingle = 2 }
    public enum BrokerTransportQualityOfService : int { NotSpecified = 0, BestEffort = 1, AtLeastOnce = 2, AtMostOnce = 3, ExactlyOnce = 4 }
    public enum OverrideValueHandling : int { Disabled = 0, LastUsableValue = 1, OverrideValue = 2 }
    public enum PubSubState : int { Disabled = 0, Paused = 1, Operational = 2, Error = 3, PreOperational = 4 }
    [Flags] public enum PubSubConfigurationRefMask : uint { None = 0, ElementAdd = 1, ElementMatch = 2, ElementModify = 4, ElementRemove = 8, ReferenceWriter = 16, ReferenceReader = 32, ReferenceWriterGroup = 64, ReferenceReaderGroup = 128, ReferenceConnection = 256, ReferencePubDataset = 512, ReferenceSubDataset = 1024, ReferenceSecurityGroup = 2048, ReferencePushTarget = 4096 }
    public enum PubSubDiagnosticsCounterClassification : int { Information = 0, Error = 1 }
    public enum DiagnosticsLevel : int { Basic = 0, Advanced = 1, Info = 2, Log = 3, Debug = 4 }
    public enum IdentityCriteriaType : int { UserName = 1, Thumbprint = 2, Role = 3, GroupId = 4, Anonymous = 5, AuthenticatedUser = 6, Application = 7, X509Subject = 8, TrustedApplication = 9 }
    [Flags] public enum UserConfigurationMask : uint { None = 0, NoDelete = 1, Disabled = 2, NoChangeByUser = 4, MustChangePassword = 8 }
    [Flags] public enum PasswordOptionsMask : uint { None = 0, SupportInitialPasswordChange = 1, SupportDisableUser = 2, SupportDisableDeleteForUser = 4, SupportNoChangeForUser = 8, SupportDescriptionForUser = 16, RequiresUpperCaseCharacters = 32, RequiresLowerCaseCharacters = 64, RequiresDigitCharacters = 128, RequiresSpecialCharacters = 256 }
    [Flags] public enum TrustListMasks : uint { None = 0, TrustedCertificates = 1, TrustedCrls = 2, IssuerCertificates = 4, IssuerCrls = 8, All = 15 }
    [Flags] public enum TrustListValidationOptions : uint { None = 0, SuppressCertificateExpired = 1, SuppressHostNameInvalid = 2, SuppressRevocationStatusUnknown = 4, SuppressIssuerCertificateExpired = 8, SuppressIssuerRevocationStatusUnknown = 16, CheckRevocationStatusOnline = 32, CheckRevocationStatusOffline = 64 }
    public enum NegotiationStatus : int { InProgress = 0, Complete = 1, Failed = 2, Unknown = 3, NoNegotiation = 4 }
    public enum TsnFailureCode : int { NoFailure = 0, InsufficientBandwidth = 1, InsufficientResources = 2, InsufficientTrafficClassBandwidth = 3, StreamIdInUse = 4, StreamDestinationAddressInUse = 5, StreamPreemptedByHigherRank = 6, LatencyHasChanged = 7, EgressPortNotAvbCapable = 8, UseDifferentDestinationAddress = 9, OutOfMsrpResources = 10, OutOfMmrpResources = 11, CannotStoreDestinationAddress = 12, PriorityIsNotAnSrcClass = 13, MaxFrameSizeTooLarge = 14, MaxFanInPortsLimitReached = 15, FirstValueChangedForStreamId = 16, VlanBlockedOnEgress = 17, VlanTaggingDisabledOnEgress = 18, SrClassPriorityMismatch = 19, FeatureNotPropagated = 20, MaxLatencyExceeded = 21, BridgeDoesNotProvideNetworkId = 22, StreamTransformNotSupported = 23, StreamIdTypeNotSupported = 24, FeatureNotSupported = 25 }
    public enum TsnStreamState : int { Disabled = 0, Configuring = 1, Ready = 2, Operational = 3, Error = 4 }
    public enum TsnTalkerStatus : int { None = 0, Ready = 1, Failed = 2 }
    public enum TsnListenerStatus : int { None = 0, Ready = 1, PartialFailed = 2, Failed = 3 }
    public enum Duplex : int { Full = 0, Half = 1, Unknown = 2 }
    public enum ChassisIdSubtype : int { ChassisComponent = 1, InterfaceAlias = 2, PortComponent = 3, MacAddress = 4, NetworkAddress = 5, InterfaceName = 6, Local = 7 }
    public enum PortIdSubtype : int { InterfaceAlias = 1, PortComponent = 2, MacAddress = 3, NetworkAddress = 4, InterfaceName = 5, AgentCircuitId = 6, Local = 7 }
    [Flags] public enum LldpSystemCapabilitiesMap : uint { None = 0, Other = 1, Repeater = 2, Bridge = 4, WlanAccessPoint = 8, Router = 16, Telephone = 32, DocsisCableDevice = 64, StationOnly = 128, CvlanComponent = 256, SvlanComponent = 512, TwoPortMacRelay = 1024 }
}

namespace NormeTra.UaBase
{
    // The numeric ids of the standard types the model attributes name (namespace 0).
    public static class ObjectTypes
    {
        public const uint BaseObjectType = 58, FolderType = 61, CertificateGroupType = 12555, FileDirectoryType = 13353, PubSubConfigurationType = 25482,
            PubSubConnectionType = 14209, PublishSubscribeType = 14416, ReaderGroupMessageType = 21091, ReaderGroupTransportType = 21090, ReaderGroupType = 17999;
    }

    public static class VariableTypes
    {
        public const uint BaseVariableType = 62, BaseDataVariableType = 63, PropertyType = 68, TwoStateVariableType = 8995, PubSubDiagnosticsCounterType = 19725;
    }

    public static class ReferenceTypes
    {
        public const uint References = 31, Organizes = 35, HasComponent = 47, HasProperty = 46, HasTypeDefinition = 40, DataSetToWriter = 14936;
    }
}

namespace NormeTra.UaBase
{
    [Flags]
    public enum NodeAttributesMask : uint
    {
        None = 0, AccessLevel = 1, ArrayDimensions = 2, BrowseName = 4, ContainsNoLoops = 8, DataType = 16, Description = 32, DisplayName = 64,
        EventNotifier = 128, Executable = 256, Historizing = 512, InverseName = 1024, IsAbstract = 2048, MinimumSamplingInterval = 4096,
        NodeClass = 8192, NodeId = 16384, Symmetric = 32768, UserAccessLevel = 65536, UserExecutable = 131072, UserWriteMask = 262144,
        ValueRank = 524288, WriteMask = 1048576, Value = 2097152, DataTypeDefinition = 4194304, RolePermissions = 8388608,
        AccessRestrictions = 16777216, All = 33554431
    }

    [Flags]
    public enum ModelChangeStructureVerbMask : byte { NodeAdded = 1, NodeDeleted = 2, ReferenceAdded = 4, ReferenceDeleted = 8, DataTypeChanged = 16 }

    public class ModelChangeStructureDataType
    {
        public NodeId Affected { get; set; }
        public NodeId AffectedType { get; set; }
        public byte Verb { get; set; }
    }
}

namespace NormeTra.UaBase
{
    public class StructureFieldDataType
    {
        public string Name { get; set; }
        public LocalizedText Description { get; set; }
        public NodeId DataType { get; set; }
        public int ValueRank { get; set; } = ValueRanks.Scalar;
        public uint[] ArrayDimensions { get; set; }
        public uint MaxStringLength { get; set; }
        public bool IsOptional { get; set; }
    }

    public class StructureFieldDataTypeCollection : List<StructureFieldDataType> { }

    public class StructureDefinitionDataType : DataTypeDefinitionDataType
    {
        public NodeId DefaultEncodingId { get; set; }
        public NodeId BaseDataType { get; set; }
        public StructureType StructureType { get; set; }
        public StructureFieldDataTypeCollection Fields { get; set; } = new StructureFieldDataTypeCollection();
    }

    public class EnumDefinitionDataType : DataTypeDefinitionDataType
    {
        public EnumFieldCollection Fields { get; set; } = new EnumFieldCollection();
    }

    public class DataTypeDefinitionDataType { }
}

namespace NormeTra.UaBase
{
    public class PublishedVariableDataTypeCollection : List<PublishedVariableDataType>, ICloneable
    {
        public PublishedVariableDataTypeCollection() { }
        public PublishedVariableDataTypeCollection(int capacity) : base(capacity) { }
        public PublishedVariableDataTypeCollection(IEnumerable<PublishedVariableDataType> values) : base(values ?? Array.Empty<PublishedVariableDataType>()) { }
        public static implicit operator PublishedVariableDataTypeCollection(PublishedVariableDataType[] values) => values == null ? null : new PublishedVariableDataTypeCollection(values);
        public static implicit operator PublishedVariableDataType[](PublishedVariableDataTypeCollection values) => values?.ToArray();
        public object Clone() { var c = new PublishedVariableDataTypeCollection(Count); foreach (var v in this) c.Add((PublishedVariableDataType)TypeUtils.Clone(v)); return c; }
    }
    public class DataSetWriterDataTypeCollection : List<DataSetWriterDataType>, ICloneable
    {
        public DataSetWriterDataTypeCollection() { }
        public DataSetWriterDataTypeCollection(int capacity) : base(capacity) { }
        public DataSetWriterDataTypeCollection(IEnumerable<DataSetWriterDataType> values) : base(values ?? Array.Empty<DataSetWriterDataType>()) { }
        public static implicit operator DataSetWriterDataTypeCollection(DataSetWriterDataType[] values) => values == null ? null : new DataSetWriterDataTypeCollection(values);
        public static implicit operator DataSetWriterDataType[](DataSetWriterDataTypeCollection values) => values?.ToArray();
        public object Clone() { var c = new DataSetWriterDataTypeCollection(Count); foreach (var v in this) c.Add((DataSetWriterDataType)TypeUtils.Clone(v)); return c; }
    }
    public class FieldTargetDataTypeCollection : List<FieldTargetDataType>, ICloneable
    {
        public FieldTargetDataTypeCollection() { }
        public FieldTargetDataTypeCollection(int capacity) : base(capacity) { }
        public FieldTargetDataTypeCollection(IEnumerable<FieldTargetDataType> values) : base(values ?? Array.Empty<FieldTargetDataType>()) { }
        public static implicit operator FieldTargetDataTypeCollection(FieldTargetDataType[] values) => values == null ? null : new FieldTargetDataTypeCollection(values);
        public static implicit operator FieldTargetDataType[](FieldTargetDataTypeCollection values) => values?.ToArray();
        public object Clone() { var c = new FieldTargetDataTypeCollection(Count); foreach (var v in this) c.Add((FieldTargetDataType)TypeUtils.Clone(v)); return c; }
    }
    public class DataSetReaderDataTypeCollection : List<DataSetReaderDataType>, ICloneable
    {
        public DataSetReaderDataTypeCollection() { }
        public DataSetReaderDataTypeCollection(int capacity) : base(capacity) { }
        public DataSetReaderDataTypeCollection(IEnumerable<DataSetReaderDataType> values) : base(values ?? Array.Empty<DataSetReaderDataType>()) { }
        public static implicit operator DataSetReaderDataTypeCollection(DataSetReaderDataType[] values) => values == null ? null : new DataSetReaderDataTypeCollection(values);
        public static implicit operator DataSetReaderDataType[](DataSetReaderDataTypeCollection values) => values?.ToArray();
        public object Clone() { var c = new DataSetReaderDataTypeCollection(Count); foreach (var v in this) c.Add((DataSetReaderDataType)TypeUtils.Clone(v)); return c; }
    }
    public class WriterGroupDataTypeCollection : List<WriterGroupDataType>, ICloneable
    {
        public WriterGroupDataTypeCollection() { }
        public WriterGroupDataTypeCollection(int capacity) : base(capacity) { }
        public WriterGroupDataTypeCollection(IEnumerable<WriterGroupDataType> values) : base(values ?? Array.Empty<WriterGroupDataType>()) { }
        public static implicit operator WriterGroupDataTypeCollection(WriterGroupDataType[] values) => values == null ? null : new WriterGroupDataTypeCollection(values);
        public static implicit operator WriterGroupDataType[](WriterGroupDataTypeCollection values) => values?.ToArray();
        public object Clone() { var c = new WriterGroupDataTypeCollection(Count); foreach (var v in this) c.Add((WriterGroupDataType)TypeUtils.Clone(v)); return c; }
    }
    public class ReaderGroupDataTypeCollection : List<ReaderGroupDataType>, ICloneable
    {
        public ReaderGroupDataTypeCollection() { }
        public ReaderGroupDataTypeCollection(int capacity) : base(capacity) { }
        public ReaderGroupDataTypeCollection(IEnumerable<ReaderGroupDataType> values) : base(values ?? Array.Empty<ReaderGroupDataType>()) { }
        public static implicit operator ReaderGroupDataTypeCollection(ReaderGroupDataType[] values) => values == null ? null : new ReaderGroupDataTypeCollection(values);
        public static implicit operator ReaderGroupDataType[](ReaderGroupDataTypeCollection values) => values?.ToArray();
        public object Clone() { var c = new ReaderGroupDataTypeCollection(Count); foreach (var v in this) c.Add((ReaderGroupDataType)TypeUtils.Clone(v)); return c; }
    }
    public class PublishedDataSetDataTypeCollection : List<PublishedDataSetDataType>, ICloneable
    {
        public PublishedDataSetDataTypeCollection() { }
        public PublishedDataSetDataTypeCollection(int capacity) : base(capacity) { }
        public PublishedDataSetDataTypeCollection(IEnumerable<PublishedDataSetDataType> values) : base(values ?? Array.Empty<PublishedDataSetDataType>()) { }
        public static implicit operator PublishedDataSetDataTypeCollection(PublishedDataSetDataType[] values) => values == null ? null : new PublishedDataSetDataTypeCollection(values);
        public static implicit operator PublishedDataSetDataType[](PublishedDataSetDataTypeCollection values) => values?.ToArray();
        public object Clone() { var c = new PublishedDataSetDataTypeCollection(Count); foreach (var v in this) c.Add((PublishedDataSetDataType)TypeUtils.Clone(v)); return c; }
    }
    public class PubSubConnectionDataTypeCollection : List<PubSubConnectionDataType>, ICloneable
    {
        public PubSubConnectionDataTypeCollection() { }
        public PubSubConnectionDataTypeCollection(int capacity) : base(capacity) { }
        public PubSubConnectionDataTypeCollection(IEnumerable<PubSubConnectionDataType> values) : base(values ?? Array.Empty<PubSubConnectionDataType>()) { }
        public static implicit operator PubSubConnectionDataTypeCollection(PubSubConnectionDataType[] values) => values == null ? null : new PubSubConnectionDataTypeCollection(values);
        public static implicit operator PubSubConnectionDataType[](PubSubConnectionDataTypeCollection values) => values?.ToArray();
        public object Clone() { var c = new PubSubConnectionDataTypeCollection(Count); foreach (var v in this) c.Add((PubSubConnectionDataType)TypeUtils.Clone(v)); return c; }
    }
    public class StandaloneSubscribedDataSetDataTypeCollection : List<StandaloneSubscribedDataSetDataType>, ICloneable
    {
        public StandaloneSubscribedDataSetDataTypeCollection() { }
        public StandaloneSubscribedDataSetDataTypeCollection(int capacity) : base(capacity) { }
        public StandaloneSubscribedDataSetDataTypeCollection(IEnumerable<StandaloneSubscribedDataSetDataType> values) : base(values ?? Array.Empty<StandaloneSubscribedDataSetDataType>()) { }
        public static implicit operator StandaloneSubscribedDataSetDataTypeCollection(StandaloneSubscribedDataSetDataType[] values) => values == null ? null : new StandaloneSubscribedDataSetDataTypeCollection(values);
        public static implicit operator StandaloneSubscribedDataSetDataType[](StandaloneSubscribedDataSetDataTypeCollection values) => values?.ToArray();
        public object Clone() { var c = new StandaloneSubscribedDataSetDataTypeCollection(Count); foreach (var v in this) c.Add((StandaloneSubscribedDataSetDataType)TypeUtils.Clone(v)); return c; }
    }
    public class DataSetMetaDataTypeCollection : List<DataSetMetaDataType>, ICloneable
    {
        public DataSetMetaDataTypeCollection() { }
        public DataSetMetaDataTypeCollection(int capacity) : base(capacity) { }
        public DataSetMetaDataTypeCollection(IEnumerable<DataSetMetaDataType> values) : base(values ?? Array.Empty<DataSetMetaDataType>()) { }
        public static implicit operator DataSetMetaDataTypeCollection(DataSetMetaDataType[] values) => values == null ? null : new DataSetMetaDataTypeCollection(values);
        public static implicit operator DataSetMetaDataType[](DataSetMetaDataTypeCollection values) => values?.ToArray();
        public object Clone() { var c = new DataSetMetaDataTypeCollection(Count); foreach (var v in this) c.Add((DataSetMetaDataType)TypeUtils.Clone(v)); return c; }
    }
    public class SecurityGroupDataTypeCollection : List<SecurityGroupDataType>, ICloneable
    {
        public SecurityGroupDataTypeCollection() { }
        public SecurityGroupDataTypeCollection(int capacity) : base(capacity) { }
        public SecurityGroupDataTypeCollection(IEnumerable<SecurityGroupDataType> values) : base(values ?? Array.Empty<SecurityGroupDataType>()) { }
        public static implicit operator SecurityGroupDataTypeCollection(SecurityGroupDataType[] values) => values == null ? null : new SecurityGroupDataTypeCollection(values);
        public static implicit operator SecurityGroupDataType[](SecurityGroupDataTypeCollection values) => values?.ToArray();
        public object Clone() { var c = new SecurityGroupDataTypeCollection(Count); foreach (var v in this) c.Add((SecurityGroupDataType)TypeUtils.Clone(v)); return c; }
    }
    public class PubSubKeyPushTargetDataTypeCollection : List<PubSubKeyPushTargetDataType>, ICloneable
    {
        public PubSubKeyPushTargetDataTypeCollection() { }
        public PubSubKeyPushTargetDataTypeCollection(int capacity) : base(capacity) { }
        public PubSubKeyPushTargetDataTypeCollection(IEnumerable<PubSubKeyPushTargetDataType> values) : base(values ?? Array.Empty<PubSubKeyPushTargetDataType>()) { }
        public static implicit operator PubSubKeyPushTargetDataTypeCollection(PubSubKeyPushTargetDataType[] values) => values == null ? null : new PubSubKeyPushTargetDataTypeCollection(values);
        public static implicit operator PubSubKeyPushTargetDataType[](PubSubKeyPushTargetDataTypeCollection values) => values?.ToArray();
        public object Clone() { var c = new PubSubKeyPushTargetDataTypeCollection(Count); foreach (var v in this) c.Add((PubSubKeyPushTargetDataType)TypeUtils.Clone(v)); return c; }
    }
}

namespace NormeTra.UaBase
{
    public class FieldMetaDataCollection : List<FieldMetaData>, ICloneable
    {
        public FieldMetaDataCollection() { }
        public FieldMetaDataCollection(int capacity) : base(capacity) { }
        public FieldMetaDataCollection(IEnumerable<FieldMetaData> values) : base(values ?? Array.Empty<FieldMetaData>()) { }
        public static implicit operator FieldMetaDataCollection(FieldMetaData[] values) => values == null ? null : new FieldMetaDataCollection(values);
        public static implicit operator FieldMetaData[](FieldMetaDataCollection values) => values?.ToArray();
        public object Clone() { var c = new FieldMetaDataCollection(Count); foreach (var v in this) c.Add((FieldMetaData)TypeUtils.Clone(v)); return c; }
    }
}

namespace NormeTra.UaServer
{
    public static class DataSetMetaDataTypeExtensions
    {
        /// <summary>Checks data set metadata before a writer or reader is built from it: every field needs a name,
        /// and names must be unique. Missing metadata passes (there is nothing to check).</summary>
        public static void Validate(this DataSetMetaDataType metaData)
        {
            if (metaData?.Fields == null) return;
            var names = new HashSet<string>();
            foreach (var field in metaData.Fields)
            {
                if (field == null || string.IsNullOrEmpty(field.Name)) throw new StatusException(StatusCodes.BadConfigurationError, "A data set field has no name.");
                if (!names.Add(field.Name)) throw new StatusException(StatusCodes.BadConfigurationError, "The data set field name '{0}' is used twice.", field.Name);
            }
        }
    }
}

namespace NormeTra.UaBase
{
    public class DatagramConnectionTransport2DataType : DatagramConnectionTransportDataType
    {
        public uint DiscoveryAnnounceRate { get; set; }
        public uint DiscoveryMaxMessageSize { get; set; }
        public string QosCategory { get; set; }
        public ExtensionObject[] DatagramQos { get; set; }
    }
    public class DatagramWriterGroupTransport2DataType : DatagramWriterGroupTransportDataType
    {
        public NetworkAddressDataType Address { get; set; }
        public string QosCategory { get; set; }
        public ExtensionObject[] DatagramQos { get; set; }
        public uint DiscoveryAnnounceRate { get; set; }
        public string Topic { get; set; }
    }
    public class DatagramDataSetReaderTransportDataType : DataSetReaderTransportDataType
    {
        public NetworkAddressDataType Address { get; set; }
        public string QosCategory { get; set; }
        public ExtensionObject[] DatagramQos { get; set; }
        public string Topic { get; set; }
    }
    public class StandaloneSubscribedDataSetRefDataType : SubscribedDataSetDataType
    {
        public string DataSetName { get; set; }
    }
}

namespace NormeTra.UaServer
{
    public static class PubSubConfigurationExtensions
    {
        /// <summary>References to every element of the configuration (Part 14 CloseAndUpdate), each with the given operation mask
        /// and the reference kind of the element: published data sets, connections, their writer and reader groups, writers and
        /// readers, subscribed data sets, security groups and push targets.</summary>
        public static IEnumerable<PubSubConfigurationRefDataType> GetReferences(this PubSubConfiguration2DataType configuration, PubSubConfigurationRefMask mask)
        {
            if (configuration == null) yield break;
            PubSubConfigurationRefDataType Ref(PubSubConfigurationRefMask kind, int element = 0, int connection = 0, int group = 0)
                => new PubSubConfigurationRefDataType { ConfigurationMask = mask | kind, ElementIndex = (ushort)element, ConnectionIndex = (ushort)connection, GroupIndex = (ushort)group };
            for (int i = 0; i < (configuration.PublishedDataSets?.Count ?? 0); i++) yield return Ref(PubSubConfigurationRefMask.ReferencePubDataset, i);
            for (int c = 0; c < (configuration.Connections?.Count ?? 0); c++)
            {
                var connection = configuration.Connections[c];
                yield return Ref(PubSubConfigurationRefMask.ReferenceConnection, 0, c);
                for (int g = 0; g < (connection?.WriterGroups?.Count ?? 0); g++)
                {
                    yield return Ref(PubSubConfigurationRefMask.ReferenceWriterGroup, 0, c, g);
                    for (int w = 0; w < (connection.WriterGroups[g]?.DataSetWriters?.Count ?? 0); w++) yield return Ref(PubSubConfigurationRefMask.ReferenceWriter, w, c, g);
                }
                for (int g = 0; g < (connection?.ReaderGroups?.Count ?? 0); g++)
                {
                    yield return Ref(PubSubConfigurationRefMask.ReferenceReaderGroup, 0, c, g);
                    for (int r = 0; r < (connection.ReaderGroups[g]?.DataSetReaders?.Count ?? 0); r++) yield return Ref(PubSubConfigurationRefMask.ReferenceReader, r, c, g);
                }
            }
            for (int i = 0; i < (configuration.SubscribedDataSets?.Count ?? 0); i++) yield return Ref(PubSubConfigurationRefMask.ReferenceSubDataset, i);
            for (int i = 0; i < (configuration.SecurityGroups?.Count ?? 0); i++) yield return Ref(PubSubConfigurationRefMask.ReferenceSecurityGroup, i);
            for (int i = 0; i < (configuration.PubSubKeyPushTargets?.Count ?? 0); i++) yield return Ref(PubSubConfigurationRefMask.ReferencePushTarget, i);
        }
    }
}
