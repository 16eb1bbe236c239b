// Stand-in for further OPC UA SDK server parts the server classes name: the event object
// (GenericEvent, EventData), the condition model base, PubSub data set messages, the message
// context, role configuration files, certificate groups, node metadata, history continuation
// points and the PubSub diagnostics event arguments.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml.Serialization;
using NormeTra.UaBase;

namespace NormeTra.UaServer
{
    /// <summary>An event as the server reports it: its fields by browse path, read by event filters.</summary>
    public class GenericEvent
    {
        private readonly Dictionary<string, Variant> m_fields = new Dictionary<string, Variant>();
        public GenericEvent(FilterManager manager) { Manager = manager; }
        public FilterManager Manager { get; private set; }
        /// <summary>Restriction on the channels the event may be delivered over.</summary>
        public AccessRestrictionType? AccessRestriction { get; set; }
        /// <summary>Permissions of the roles that may receive the event; null means every role.</summary>
        public IRolePermissions RolePermissions { get; set; }

        public static string ToPath(params QualifiedName[] browsePath) => string.Join("/", browsePath.Select(b => b?.ToString()));
        public static string ToPath(IEnumerable<QualifiedName> browsePath) => string.Join("/", browsePath.Select(b => b?.ToString()));
        public string ToPath(params string[] browseNames) => string.Join("/", browseNames);

        /// <summary>Sets a field by the handle the filter manager gave its browse path.</summary>
        public void Set(int fieldHandle, Variant value) => Set(Manager?.GetFieldPath(fieldHandle) ?? fieldHandle.ToString(), value);

        public void Set(string browsePath, Variant value) { lock (m_fields) m_fields[browsePath ?? ""] = value; }
        public void Set(QualifiedName browseName, Variant value) => Set(ToPath(browseName), value);
        public void Set(IEnumerable<QualifiedName> browsePath, Variant value) => Set(ToPath(browsePath), value);
        public Variant Get(string browsePath) { lock (m_fields) return m_fields.TryGetValue(browsePath ?? "", out var v) ? v : Variant.Null; }
        public Variant Get(QualifiedName browseName) => Get(ToPath(browseName));

        public byte[] EventId { get => Get(BrowseNames.EventId).Value as byte[]; set => Set(BrowseNames.EventId, new Variant(value)); }
        public NodeId EventType { get => Get(BrowseNames.EventType).Value as NodeId; set => Set(BrowseNames.EventType, new Variant(value)); }
        public NodeId SourceNode { get => Get(BrowseNames.SourceNode).Value as NodeId; set => Set(BrowseNames.SourceNode, new Variant(value)); }
        public string SourceName { get => Get(BrowseNames.SourceName).Value as string; set => Set(BrowseNames.SourceName, new Variant(value)); }
        public DateTime Time { get { var v = Get(BrowseNames.Time).Value; return v is DateTime d ? d : DateTime.MinValue; } set => Set(BrowseNames.Time, new Variant(value)); }
        public LocalizedText Message { get => Get(BrowseNames.Message).Value as LocalizedText; set => Set(BrowseNames.Message, new Variant(value)); }
        public ushort Severity { get { var v = Get(BrowseNames.Severity).Value; return v is ushort s ? s : (ushort)0; } set => Set(BrowseNames.Severity, new Variant(value)); }

        /// <summary>Sets the EventId and times that every event carries.</summary>
        public void Initialize(byte[] eventId, NodeId eventType, NodeId sourceNode, string sourceName, EventSeverity severity, LocalizedText message)
        {
            EventId = eventId ?? Guid.NewGuid().ToByteArray(); EventType = eventType; SourceNode = sourceNode; SourceName = sourceName;
            Severity = (ushort)severity; Message = message; Time = DateTime.UtcNow; Set(BrowseNames.ReceiveTime, new Variant(DateTime.UtcNow));
        }
    }

    /// <summary>The fields an event monitored item takes from one event.</summary>
    public class EventData
    {
        public EventData() { }
        public EventData(IList<Variant> fields) { EventFields = new List<Variant>(fields); }
        public List<Variant> EventFields { get; set; } = new List<Variant>();
        public NodeId ConditionId { get; set; }
        public bool IsRefresh { get; set; }
    }

}

namespace NormeTra.UaBase
{
    /// <summary>The browse names of standard nodes (event fields, method arguments).</summary>
    public static class BrowseNames
    {
        public const string InputArguments = "InputArguments", OutputArguments = "OutputArguments", NodeVersion = "NodeVersion", EnumStrings = "EnumStrings", EnumValues = "EnumValues",
            EventId = "EventId", EventType = "EventType", SourceNode = "SourceNode", SourceName = "SourceName", Time = "Time",
            ReceiveTime = "ReceiveTime", Message = "Message", Severity = "Severity", Retain = "Retain", ConditionName = "ConditionName", BranchId = "BranchId";
    }
}

namespace NormeTra.UaServer
{

    /// <summary>A PubSub data set message as a writer produces it and a reader consumes it.</summary>
    public abstract class DataSetMessage
    {
        public ushort DataSetWriterId { get; set; }
        public uint SequenceNumber { get; set; }
        public DateTime Timestamp { get; set; }
        public StatusCode Status { get; set; }
        public ConfigurationVersionDataType Version { get; set; }
        public DataSetMetaDataType MetaData { get; set; }

        /// <summary>The sequence number as a number; status Bad where it is none.</summary>
        public static uint SequenceNumberToUInt(object sequenceNumber, out StatusCode status)
        {
            try { status = StatusCodes.Good; return sequenceNumber == null ? 0u : Convert.ToUInt32(sequenceNumber); }
            catch (Exception e) when (e is InvalidCastException || e is OverflowException || e is FormatException) { status = StatusCodes.BadTypeMismatch; return 0u; }
        }

        public static ushort SequenceNumberToUInt16(object sequenceNumber, out StatusCode status) => unchecked((ushort)SequenceNumberToUInt(sequenceNumber, out status));

        public class DataKeyFrame : DataSetMessage { public DataValue[] DataSetFields { get; set; } }
        public class DataDeltaFrame : DataSetMessage { public KeyValuePair<ushort, DataValue>[] DeltaFrameFields { get; set; } = Array.Empty<KeyValuePair<ushort, DataValue>>(); public int FieldCount { get; set; } }
        public class Event : DataSetMessage { public Variant[] EventFields { get; set; } = Array.Empty<Variant>(); }
        public class KeepAlive : DataSetMessage { }
    }

    /// <summary>What a PubSub element reports of itself: its status and counters (increments since the last report).</summary>
    public class PubSubElementDiagnosticsEventArgs : EventArgs
    {
        public StatusCode Status { get; set; }
        public StatusCode StatusCode { get => Status; set => Status = value; }
        public string Message { get; set; }
    }
    public class PubSubConnectionDiagnosticsEventArgs : PubSubElementDiagnosticsEventArgs { public string ResolvedAddress { get; set; } }
    public class WriterGroupDiagnosticsEventArgs : PubSubElementDiagnosticsEventArgs
    {
        public uint SentNetworkMessagesCounter { get; set; }
        public uint FailedTransmissionsCounter { get; set; }
        public uint EncryptionErrorsCounter { get; set; }
        public uint? SecurityTokenId { get; set; }
        public double? TimeToNextTokenId { get; set; }
    }
    public class ReaderGroupDiagnosticsEventArgs : PubSubElementDiagnosticsEventArgs
    {
        public uint ReceivedNetworkMessagesCounter { get; set; }
        public uint ReceivedInvalidNetworkMessagesCounter { get; set; }
        public uint DecryptionErrorsCounter { get; set; }
    }
    public class DataSetWriterDiagnosticsEventArgs : PubSubElementDiagnosticsEventArgs
    {
        public uint FailedDataSetMessagesCounter { get; set; }
        public object SequenceNumber { get; set; }
        public ConfigurationVersionDataType Version { get; set; }
    }
    public class DataSetReaderDiagnosticsEventArgs : PubSubElementDiagnosticsEventArgs
    {
        public uint FailedDataSetMessagesCounter { get; set; }
        public uint MissedMessagesBySequenceNumberCounter { get; set; }
        public uint MissedMessagesByTimeoutCounter { get; set; }
        public uint OutOfOrderMessagesCounter { get; set; }
        public uint ForcedKeyResetCounter { get; set; }
        public uint? SecurityTokenId { get; set; }
        public double? TimeToNextTokenId { get; set; }
        public object SequenceNumber { get; set; }
        public ConfigurationVersionDataType Version { get; set; }
    }

    /// <summary>What a node manager is asked about a node (class, names, type, data type).</summary>
    public class NodeMetadata
    {
        public NodeId NodeId { get; set; }
        public NodeClass NodeClass { get; set; }
        public QualifiedName BrowseName { get; set; }
        public LocalizedText DisplayName { get; set; }
        public ExpandedNodeId TypeDefinition { get; set; }
        public NodeId DataType { get; set; }
        public NodeId DataTypeId { get => DataType; set => DataType = value; }
        public NodeId TypeDefinitionId { get; set; }
        public int ValueRank { get; set; }
        public uint[] ArrayDimensions { get; set; }
        public StatusCode StatusCode { get; set; }
    }

    /// <summary>How a node manager answers an attribute of a node (in memory, or through a handle of the application).</summary>
    public class NodeAttributeConfiguration
    {
        public uint HandleType { get; set; }
        public object HandleData { get; set; }
        public Node Node { get; set; }
    }

    /// <summary>Reads the stored history of one variable, one value at a time, for a history read continuation point.</summary>
    public interface IHistoryDataReader
    {
        /// <summary>Moves to the next stored value; false when there is none.</summary>
        bool Next();
        /// <summary>Positions the reader at the given time, searching forwards or backwards; simple bounds take the bounding values as they are.</summary>
        void Move(DateTime timestamp, bool forward, bool useSimpleBounds);
        DataValue GetValue();
        ModificationInfo GetModificationInfo();
    }

    public class HistoryDataReadContinuationPoint : HistoryContinuationPoint
    {
        public IHistoryDataReader Reader { get; set; }
        public string IndexRange { get; set; }
        public QualifiedName DataEncoding { get; set; }
        public bool ApplyIndexRangeAndEncoding { get; set; }
    }
    public class HistoryDataReadRawContinuationPoint : HistoryDataReadContinuationPoint
    {
        public bool IsReadModified { get; set; }
        public uint NumValuesPerNode { get; set; }
        public DataValue SavedValue { get; set; }
    }
    public class HistoryDataReadProcessedContinuationPoint : HistoryDataReadContinuationPoint { public IAggregateCalculator Calculator { get; set; } }
    public class HistoryDataReadAtTimeContinuationPoint : HistoryDataReadContinuationPoint
    {
        public int Index { get; set; }
        public DateTime[] ReqTimes { get; set; }
        public bool Stepped { get; set; }
        public bool UseSimpleBounds { get; set; }
        public TimestampsToReturn TimestampsToReturn { get; set; }
    }

}

namespace NormeTra.UaServer
{
}

namespace NormeTra.UaServer.RoleConfiguration
{

    /// <summary>Reads and writes the role configuration file (XML).</summary>
    public static class RoleConfigurationHandler
    {
        public static NormeTra.UaSchema.RoleConfigurations Load(FileInfo file) => Load(file?.FullName);

        public static NormeTra.UaSchema.RoleConfigurations Load(string file)
        {
            using (var stream = File.OpenRead(file))
            {
                var result = (NormeTra.UaSchema.RoleConfigurations)new XmlSerializer(typeof(NormeTra.UaSchema.RoleConfigurations)).Deserialize(stream);
                result.FilePath = file;
                return result;
            }
        }

        public static void Save(NormeTra.UaSchema.RoleConfigurations configurations)
        {
            if (string.IsNullOrEmpty(configurations?.FilePath)) throw new InvalidOperationException("The role configuration has no file.");
            using (var stream = File.Create(configurations.FilePath)) new XmlSerializer(typeof(NormeTra.UaSchema.RoleConfigurations)).Serialize(stream, configurations);
        }
    }
}

namespace NormeTra.UaServer.UserManagement
{
    /// <summary>A user of the server's user management.</summary>
    public class UserConfiguration
    {
        public string UserName { get; set; }
        public string PasswordHash { get; set; }
        public uint UserConfigurationMask { get; set; }
        public string Description { get; set; }
        public NodeId[] RoleIds { get; set; }
    }
}

namespace NormeTra.UaBase
{
    public static class NamespaceUris { public const string OpcUa = Namespaces.OpcUa; }


    /// <summary>The limits and tables a message is encoded and decoded with.</summary>
    public class MessageContext
    {
        public MessageContext() { }
        public MessageContext(MessageContext template)
        {
            if (template == null) return;
            NamespaceUris = template.NamespaceUris; ServerUris = template.ServerUris; MaxArrayLength = template.MaxArrayLength;
            MaxStringLength = template.MaxStringLength; MaxByteStringLength = template.MaxByteStringLength; MaxMessageSize = template.MaxMessageSize;
            Factory = template.Factory;
        }
        /// <summary>The structures known by their encoding ids.</summary>
        public EncodeableFactory Factory { get; set; } = new EncodeableFactory();
        public NamespaceTable NamespaceUris { get; set; } = new NamespaceTable();
        public StringTable ServerUris { get; set; } = new StringTable();
        public int MaxArrayLength { get; set; } = 65535;
        public int MaxStringLength { get; set; } = 1048576;
        public int MaxByteStringLength { get; set; } = 1048576;
        public int MaxMessageSize { get; set; } = 4194304;
    }

    /// <summary>A list that tells whether it was changed since it was made.</summary>
    public class TrackedObjectList<T> : List<T>
    {
        public TrackedObjectList() { }
        public TrackedObjectList(IEnumerable<T> items) : base(items) { }
        public bool IsChanged { get; set; }
    }

    public struct Uuid : IEquatable<Uuid>
    {
        private readonly Guid m_guid;
        public Uuid(Guid guid) { m_guid = guid; }
        public Uuid(string text) { m_guid = new Guid(text); }
        public static readonly Uuid Empty = new Uuid(Guid.Empty);
        public static implicit operator Guid(Uuid u) => u.m_guid;
        public static implicit operator Uuid(Guid g) => new Uuid(g);
        public bool Equals(Uuid other) => m_guid == other.m_guid;
        public override bool Equals(object obj) => obj is Uuid u && Equals(u);
        public override int GetHashCode() => m_guid.GetHashCode();
        public override string ToString() => m_guid.ToString();
    }

    /// <summary>A multi-dimensional array as a variant carries it: the elements in row order and the dimensions.</summary>
    public class Matrix : ICloneable
    {
        public Matrix(Array elements, BuiltInType builtInType, params int[] dimensions) { Elements = elements; BuiltInType = builtInType; Dimensions = dimensions; }
        public Array Elements { get; private set; }
        public BuiltInType BuiltInType { get; private set; }
        public int[] Dimensions { get; private set; }
        public object Clone() => new Matrix((Array)Elements?.Clone(), BuiltInType, (int[])Dimensions?.Clone());
    }

    public class AnnotationDataType { public string Message { get; set; } public string UserName { get; set; } public DateTime AnnotationTime { get; set; } }
    public class QuantityDimension : ICloneable { public object Clone() => MemberwiseClone(); public sbyte MassExponent { get; set; } public sbyte LengthExponent { get; set; } public sbyte TimeExponent { get; set; } public sbyte ElectricCurrentExponent { get; set; } public sbyte AmountOfSubstanceExponent { get; set; } public sbyte LuminousIntensityExponent { get; set; } public sbyte AbsoluteTemperatureExponent { get; set; } public sbyte DimensionlessExponent { get; set; } }
    public class PriorityMappingEntryType { public string MappingUri { get; set; } public string PriorityLabel { get; set; } public byte PriorityValue_PCP { get; set; } public uint PriorityValue_DSCP { get; set; } }
    public class LldpManagementAddressTxPortType { public uint AddressSubtype { get; set; } public string ManAddress { get; set; } public bool TxEnable { get; set; } public uint AddrLen { get; set; } public uint IfSubtype { get; set; } public uint IfId { get; set; } }
    public class LldpManagementAddressType { public uint AddressSubtype { get; set; } public string Address { get; set; } public uint IfSubtype { get; set; } public uint IfId { get; set; } }
    public class LldpTlvType { public uint TlvType { get; set; } public byte[] TlvInfo { get; set; } }
}

namespace NormeTra.UaServer
{
    /// <summary>The role file's endpoints and identities as the server's structures.</summary>
    public static class RoleTypeExtensions
    {
        public static EndpointType[] GetEndpoints(this NormeTra.UaSchema.RoleType role)
            => (role.Endpoints ?? new NormeTra.UaSchema.EndpointType[0]).Select(e => new EndpointType { EndpointUrl = e.EndpointUrl, SecurityMode = e.SecurityMode, SecurityPolicyUri = e.SecurityPolicyUri, TransportProfileUri = e.TransportProfileUri }).ToArray();

        public static void SetEndpoints(this NormeTra.UaSchema.RoleType role, IEnumerable<EndpointType> endpoints)
            => role.Endpoints = endpoints?.Select(e => new NormeTra.UaSchema.EndpointType { EndpointUrl = e.EndpointUrl, SecurityMode = e.SecurityMode, SecurityPolicyUri = e.SecurityPolicyUri, TransportProfileUri = e.TransportProfileUri }).ToArray();

        public static IdentityMappingRuleType[] GetIdentities(this NormeTra.UaSchema.RoleType role)
            => (role.Identities ?? new NormeTra.UaSchema.IdentityType[0]).Select(i => new IdentityMappingRuleType { CriteriaType = (IdentityCriteriaType)i.CriteriaType, Criteria = i.Criteria }).ToArray();

        public static void SetIdentities(this NormeTra.UaSchema.RoleType role, IEnumerable<IdentityMappingRuleType> identities)
            => role.Identities = identities?.Select(i => new NormeTra.UaSchema.IdentityType { CriteriaType = (int)i.CriteriaType, Criteria = i.Criteria }).ToArray();
    }
}

namespace NormeTra.UaServer
{
    /// <summary>The product licence the SDK reads. The stand-in holds no licences and can make none: the only
    /// licence is <see cref="None"/>, which enables nothing, so licence checks stay in force and refuse.</summary>
    public sealed class ProductLicense
    {
        private ProductLicense() { }
        /// <summary>No licence installed: no PubSub SDK.</summary>
        public static ProductLicense None { get; } = new ProductLicense();
        public bool PubSubSDK => false;
        public string ProductExecutablePubSub => null;
    }
}
