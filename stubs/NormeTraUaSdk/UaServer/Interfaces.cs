// Stand-in declarations for the remaining OPC UA SDK server types that the server classes name:
// the PubSub runtime interfaces, user, role and certificate interfaces, and the standard models
// the generated model library would provide (members as the callers use them).
using System;
using System.Collections.Generic;
using NormeTra.UaBase;

namespace NormeTra.UaServer
{
    /// <summary>Receives the data set messages a reader takes from the network.</summary>
    public interface IDataSetMessageSink : IDisposable
    {
        void OnStart();
        void OnStop();
        void OnNext(IList<DataSetMessage> messages);
        void OnError(StatusCode error);
    }

    /// <summary>Produces the data set messages a writer sends.</summary>
    public interface IDataSetMessageSource : IDisposable
    {
        uint NextSequenceNumber { get; }
    }

    /// <summary>A running PubSub element (connection, group, writer or reader) of a transport.</summary>
    public interface IPubSubElement : IDisposable
    {
        event EventHandler<PubSubElementDiagnosticsEventArgs> DiagnosticsUpdated;
        System.Threading.Tasks.Task StartAsync();
        void Pause();
    }

    /// <summary>An additional connection property a transport supports, shown under its parent node.</summary>
    public class PubSubNormativeProperty
    {
        public NodeId NodeId { get; set; }
        public QualifiedName Key { get; set; }
        public LocalizedText Description { get; set; }
        public Variant Value { get; set; }
        /// <summary>The values the property may take (a selection list), or null.</summary>
        public string[] PossibleValues { get; set; }
        /// <summary>The transport profiles the property applies to, or null for all.</summary>
        public string[] SupportedTransportProfiles { get; set; }
    }

    /// <summary>The PubSub limits of the server's settings; zero in the settings means the default limit.</summary>
    public class PubSubLimits
    {
        public PubSubLimits(NormeTra.UaSchema.PubSubSettings settings)
        {
            static uint Or(uint value, uint fallback) => value != 0 ? value : fallback;
            MaxPubSubConnections = Or(settings?.MaxPubSubConnections ?? 0, 10);
            MaxWriterGroups = Or(settings?.MaxWriterGroups ?? 0, 100);
            MaxReaderGroups = Or(settings?.MaxReaderGroups ?? 0, 100);
            MaxDataSetWriters = Or(settings?.MaxDataSetWriters ?? 0, 1000);
            MaxDataSetReaders = Or(settings?.MaxDataSetReaders ?? 0, 1000);
            MaxFieldsPerDataSet = Or(settings?.MaxFieldsPerDataSet ?? 0, 1000);
            MaxSecurityGroups = Or(settings?.MaxSecurityGroups ?? 0, 100);
            MaxPublishedDataSets = Or(settings?.MaxPublishedDataSets ?? 0, 1000);
        }
        public uint MaxPubSubConnections { get; }
        public uint MaxWriterGroups { get; }
        public uint MaxReaderGroups { get; }
        public uint MaxDataSetWriters { get; }
        public uint MaxDataSetReaders { get; }
        public uint MaxFieldsPerDataSet { get; }
        public uint MaxSecurityGroups { get; }
        public uint MaxPublishedDataSets { get; }
    }

    /// <summary>OPC UA VersionTime: seconds since 2000-01-01 UTC.</summary>
    public static class VersionTime
    {
        private static readonly DateTime s_base = new DateTime(2000, 1, 1, 0, 0, 0, DateTimeKind.Utc);
        public static uint Now => FromDateTime(DateTime.UtcNow);
        public static uint FromDateTime(DateTime time) => (uint)Math.Max(0, Math.Min(uint.MaxValue, (time.ToUniversalTime() - s_base).TotalSeconds));
        public static DateTime ToDateTime(uint versionTime) => s_base.AddSeconds(versionTime);
    }

    /// <summary>Creates transport connections (UDP, MQTT…); the stand-in registers none.</summary>
    public interface IPubSubConnectionProvider
    {
        bool CanUseSecurityGroups { get; }
        string[] SupportedTransportProfiles { get; }
        IEnumerable<PubSubNormativeProperty> SupportedAdditionalProperties { get; }
        IPubSubConnection CreateConnection(Variant publisherId, string transportProfileUri, NetworkAddressDataType address, KeyValuePair[] connectionProperties, ConnectionTransportDataType transportSettings, IKeyCredentialProvider credentialProvider);
    }

    public interface IPubSubConnection : IPubSubElement
    {
        new event EventHandler<PubSubConnectionDiagnosticsEventArgs> DiagnosticsUpdated;
        bool CanUseSecurityGroups { get; }
        IWriterGroup CreateWriterGroup(MessageContext messageContext, MessageSecurityMode securityMode, IPubSubSecurityGroup securityGroup, ushort writerGroupId, string name, double publishingInterval, double keepAliveTime, byte priority, string headerLayoutUri, KeyValuePair[] groupProperties, WriterGroupTransportDataType transportSettings, WriterGroupMessageDataType messageSettings);
        IReaderGroup CreateReaderGroup(MessageContext messageContext, MessageSecurityMode securityMode, IPubSubSecurityGroup securityGroup);
    }

    public interface IWriterGroup : IPubSubElement
    {
        new event EventHandler<WriterGroupDiagnosticsEventArgs> DiagnosticsUpdated;
        IDataSetWriter CreateDataSetWriter(ushort dataSetWriterId, string name, DataSetFieldContentMask dataSetFieldContentMask, KeyValuePair[] dataSetWriterProperties, DataSetWriterTransportDataType transportSettings, DataSetWriterMessageDataType messageSettings, IDataSetMessageSource source);
    }

    public interface IReaderGroup : IPubSubElement
    {
        new event EventHandler<ReaderGroupDiagnosticsEventArgs> DiagnosticsUpdated;
        IDataSetReader CreateDataSetReader(Variant publisherId, ushort writerGroupId, ushort dataSetWriterId, DataSetMetaDataType dataSetMetaData, DataSetFieldContentMask dataSetFieldContentMask, double messageReceiveTimeout, uint keyFrameCount, string headerLayoutUri, MessageSecurityMode? securityMode, IPubSubSecurityGroup securityGroup, KeyValuePair[] dataSetReaderProperties, DataSetReaderTransportDataType transportSettings, DataSetReaderMessageDataType messageSettings, IDataSetMessageSink sink);
    }

    public interface IDataSetWriter : IPubSubElement
    {
        new event EventHandler<DataSetWriterDiagnosticsEventArgs> DiagnosticsUpdated;
    }

    public interface IDataSetReader : IPubSubElement
    {
        new event EventHandler<DataSetReaderDiagnosticsEventArgs> DiagnosticsUpdated;
    }
    public interface IWriterGroupMethods
    {
        StatusCode AddDataSetWriter(RequestContext context, WriterGroupModel model, DataSetWriterDataType configuration, out NodeId dataSetWriterNodeId);
        StatusCode RemoveDataSetWriter(RequestContext context, WriterGroupModel model, NodeId dataSetWriterNodeId);
    }
    public interface IWriterGroupAsyncMethods
    {
        System.Threading.Tasks.Task<WriterGroupModel.AddDataSetWriterAsyncResult> AddDataSetWriterAsync(RequestContext context, WriterGroupModel model, DataSetWriterDataType configuration, System.Threading.CancellationToken cancellationToken);
        System.Threading.Tasks.Task<StatusCode> RemoveDataSetWriterAsync(RequestContext context, WriterGroupModel model, NodeId dataSetWriterNodeId, System.Threading.CancellationToken cancellationToken);
    }

    public interface IUserManagementMethods
    {
        StatusCode AddUser(RequestContext context, UserManagementModel model, string UserName, string Password, UserConfigurationMask UserConfiguration, string Description);
        StatusCode ChangePassword(RequestContext context, UserManagementModel model, string OldPassword, string NewPassword);
        StatusCode ModifyUser(RequestContext context, UserManagementModel model, string UserName, bool ModifyPassword, string Password, bool ModifyUserConfiguration, UserConfigurationMask UserConfiguration, bool ModifyDescription, string Description);
        StatusCode RemoveUser(RequestContext context, UserManagementModel model, string UserName);
    }
    public interface IUserManagementAsyncMethods
    {
        System.Threading.Tasks.Task<StatusCode> AddUserAsync(RequestContext context, UserManagementModel model, string UserName, string Password, UserConfigurationMask UserConfiguration, string Description, System.Threading.CancellationToken cancellationToken);
        System.Threading.Tasks.Task<StatusCode> ChangePasswordAsync(RequestContext context, UserManagementModel model, string OldPassword, string NewPassword, System.Threading.CancellationToken cancellationToken);
        System.Threading.Tasks.Task<StatusCode> ModifyUserAsync(RequestContext context, UserManagementModel model, string UserName, bool ModifyPassword, string Password, bool ModifyUserConfiguration, UserConfigurationMask UserConfiguration, bool ModifyDescription, string Description, System.Threading.CancellationToken cancellationToken);
        System.Threading.Tasks.Task<StatusCode> RemoveUserAsync(RequestContext context, UserManagementModel model, string UserName, System.Threading.CancellationToken cancellationToken);
    }
    public interface ITrustListMethods
    {
        StatusCode OpenWithMasks(RequestContext context, TrustListModel model, uint masks, out uint fileHandle);
        StatusCode CloseAndUpdate(RequestContext context, TrustListModel model, uint fileHandle, out bool restartRequired);
        StatusCode AddCertificate(RequestContext context, TrustListModel model, byte[] certificate, bool isTrustedCertificate);
        StatusCode RemoveCertificate(RequestContext context, TrustListModel model, string thumbprint, bool isTrustedCertificate);
    }
    public interface INodeAccessInfoFactory { }
    public interface IDefinitionHelper { }
    /// <summary>Maps a model object onto nodes: its handle, and the values of its mappings.</summary>
    public interface IModelMapper
    {
        ModelHandle GetModelHandle(StringTable namespaceUris, object instance);
        DataValue GetValue(IMapperContext context, ModelMapping mapping);
        bool SetValue(IMapperContext context, ModelMapping mapping, DataValue value);
    }
    public interface IStructureDefinitionSettings : IDataTypeDefinitionSettings { NodeId SuperTypeId { get; set; } NodeId BinaryEncodingId { get; } NodeId XmlEncodingId { get; } StructureFieldDataSettingsCollection Fields { get; } DataTypeNode DataTypeNode { get; set; } }
    public interface IEnumDefinitionSettings : IDataTypeDefinitionSettings { EnumFieldCollection Fields { get; } }
    public interface IDataTypeDefinitionSettings { }
    [Flags] public enum PubSubDataTypeFlags { None = 0, IncludeChildren = 1, IncludePersistOnlyData = 2, PubSubBackup = 4 }
    public enum ReducedPubSubState { Disabled = 0, Paused = 1, Enabled = 2 }
    public enum PubSubElementState { Stopped = 0, Starting = 1, Started = 2, Paused = 3, Restarting = 4, StartError = 5 }
    [Flags] public enum FileAccessModes { None = 0, Read = 1, Write = 2, EraseExisting = 4, Append = 8, Erase = 4 }
    [Flags] public enum NodeMetadataMask { None = 0, NodeClass = 1, BrowseName = 2, DisplayName = 4, TypeDefinition = 8, DataType = 16, All = 31 }
}
namespace NormeTra.UaBase
{
    /// <summary>Numbers the user and group names of node access information (scopes), so that a user's scope ids can be matched.</summary>
    public interface IScopeMapper
    {
        uint GetScopeId(string name);
    }

    public class DefaultScopeMapper : IScopeMapper
    {
        private readonly Dictionary<string, uint> m_ids = new Dictionary<string, uint>(StringComparer.OrdinalIgnoreCase);
        public uint GetScopeId(string name)
        {
            lock (m_ids)
            {
                if (name == null) return 0;
                if (!m_ids.TryGetValue(name, out var id)) m_ids[name] = id = (uint)m_ids.Count + 1;
                return id;
            }
        }
    }
    [Flags] public enum PermissionTypeDataType : uint { None = 0, Browse = 1, ReadRolePermissions = 2, WriteAttribute = 4, WriteRolePermissions = 8, WriteHistorizing = 16, Read = 32, Write = 64, ReadHistory = 128, InsertHistory = 256, ModifyHistory = 512, DeleteHistory = 1024, ReceiveEvents = 2048, Call = 4096, AddReference = 8192, RemoveReference = 16384, DeleteNode = 32768, AddNode = 65536,
        // the names the server uses for the same bits (UserAccessMask)
        ReadDataHistory = ReadHistory, InsertDataHistory = InsertHistory, UpdateDataHistory = ModifyHistory, DeleteDataHistory = DeleteHistory, ModifyRolePermissions = WriteRolePermissions, WriteMetadata = WriteAttribute }
}
