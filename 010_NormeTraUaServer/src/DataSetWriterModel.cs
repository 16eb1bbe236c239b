/*
 * Keeps a PubSub DataSetWriter configuration as a node model and keeps one live writer built from
 * it. The constructor validates its inputs, copies the configuration into properties, builds the
 * message and transport settings models and the diagnostics, then subscribes to the published data
 * set and asks the writer group to create the live writer. Update applies a new configuration in
 * place and rebuilds the live writer. A change of WriterGroup rebuilds or disposes the writer
 * unless the model is in the configuring state. Disposing a live writer saves its next sequence
 * number in a State, so a rebuilt writer for the same data set name and version continues the
 * sequence. Writer diagnostics are posted through a synchronization context, and ToDataType
 * exports the configuration, adding role ids only when persist-only data is requested.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using NormeTra.UaServer;
using NormeTra.UaBase;

namespace NormeTra.UaServer
{
    /// <remarks />
    [UaAutoNodeVersion]
    [UaTypeDefinition(NodeId = 15298u, NamespaceUri = Namespaces.OpcUa)]
    public class DataSetWriterModel : BaseObjectModel, IDisposable
    {
        /// <summary>
        /// Property key for role ids. ExtractDataSetWriterProperties strips every namespace-0 key
        /// starting with "persistonly-" from the visible properties. GetDataSetWriterProperties
        /// adds this one back only when persist-only data is requested.
        /// </summary>
        private static readonly QualifiedName s_rolePermissionName = new QualifiedName("persistonly-RolePermissions");
        readonly IPublishedDataSet m_dataSet;
        /// <summary>
        /// Created in the constructor; DataSetWriter_DiagnosticsUpdated posts all its node updates
        /// through it, and Dispose disposes it.
        /// </summary>
        readonly SynchronizationContextPoster m_synchronizationContext;
        readonly String[] m_fullPath;
        IDataSetWriter m_dataSetWriter;
        IDataSetMessageSource m_source;
        /// <summary>
        /// Either passed in as lastState or written by DisposeDataSetWriter; CreateDataSetWriter
        /// reads it to choose the first sequence number, and StateObject exposes it so a later
        /// instance can continue.
        /// </summary>
        State m_lastState;
        readonly String[] m_localeIds;
        /// <summary>
        /// Roles handed to Subscribe; the constructor takes the roles argument, else the roles
        /// found in the persist-only property.
        /// </summary>
        NodeId[] m_roleIds;
        IWriterGroup m_writerGroup;
        DataSetFieldContentMask m_DataSetFieldContentMask;
        UInt16 m_DataSetWriterId;
        KeyValuePair[] m_DataSetWriterProperties;
        UInt32? m_KeyFrameCount;

        /// <summary>
        /// Snapshot of sequence numbering, tied to the data set name and configuration version it
        /// was taken for.
        /// </summary>
        internal class State
        {
            public String DataSetName { get; set; }
            public ConfigurationVersionDataType ConfigurationVersion { get; set; }
            public UInt32 NextSequenceNumber { get; set; }
            /// <summary>
            /// True only when the name, major version and minor version all match; any null piece
            /// gives false. Example: a state saved for "A" at 1.0 does not match "A" at 1.1, so the
            /// new writer starts again at 0.
            /// </summary>
            internal Boolean IsFor(IPublishedDataSet m_dataSet)
            {
                if (DataSetName == null || ConfigurationVersion == null || m_dataSet?.DataSetMetaData?.ConfigurationVersion == null)
                {
                    return false;
                }

                ConfigurationVersionDataType configurationVersion = m_dataSet.DataSetMetaData.ConfigurationVersion;
                return DataSetName == m_dataSet.Name &&
                    ConfigurationVersion.MajorVersion == configurationVersion.MajorVersion &&
                    ConfigurationVersion.MinorVersion == configurationVersion.MinorVersion;
            }
        }

        /// <summary>
        /// Gets the name of the DataSetWriter.
        /// </summary>
        public String Name { get; }

        /// <summary>
        /// Gets the full path defined by all browse names starting from the connection or the DataSetClass object.
        /// </summary>
        internal IEnumerable<String> FullPath => m_fullPath;

        /// <summary>
        /// Gets or sets the id of the node.
        /// </summary>
        [UaInstanceDeclaration(AttributeId = global::NormeTra.UaBase.Attributes.NodeId, IsAttribute = true)]
        public NodeId NodeId { get; set; }

        /// <summary>
        /// Gets the DataSet the DataSetWriter refers to.
        /// </summary>
        [UaReference(ReferenceTypeId = ReferenceTypes.DataSetToWriter, IsInverse = true)]
        public NodeId ReferencedDataSet { get; }

        /// <summary>
        /// Gets the name of the DataSet the DataSetWriter refers to.
        /// </summary>
        public String PublishedDataSetName => m_dataSet.Name;

        /// <summary>
        /// Gets or sets the assigned WriterGroup.
        /// </summary>
        public IWriterGroup WriterGroup
        {
            get => m_writerGroup;
            set => SetField(ref m_writerGroup, value);
        }

        /// <summary>
        /// Gets the saved last state.
        /// </summary>
        public object StateObject => m_lastState;

        internal IPublishedDataSet PublishedDataSet => m_dataSet;

        /// <summary>
        /// Throws on a null writerGroup, parentPath, configuration or dataSet; localeIds, roles and
        /// lastState may be null.
        /// </summary>
        internal DataSetWriterModel(IWriterGroup writerGroup, IEnumerable<string> parentPath, DataSetWriterDataType configuration, IPublishedDataSet dataSet, String[] localeIds, NodeId[] roles, object lastState)
        {
            if (writerGroup == null) { throw new ArgumentNullException(nameof(writerGroup)); }
            if (parentPath == null) { throw new ArgumentNullException(nameof(parentPath)); }
            if (configuration == null) { throw new ArgumentNullException(nameof(configuration)); }
            if (dataSet == null) { throw new ArgumentNullException(nameof(dataSet)); }

            // Called before any field is assigned, so metadata that fails validation stops
            // construction before a writer is created.
            dataSet.DataSetMetaData.Validate();

            m_synchronizationContext = SynchronizationContextPoster.Create();
            m_dataSet = dataSet;
            ReferencedDataSet = m_dataSet.NodeId;
            // A lastState of any other type becomes null, and the first writer then starts at
            // sequence number 0.
            m_lastState = lastState as State;
            Name = configuration.Name;
            // Full path is the parent path plus this writer's name, e.g. ["Conn", "Group"] and
            // "W1" give ["Conn", "Group", "W1"].
            m_fullPath = new List<String>(parentPath) { Name }.ToArray();

            DataSetFieldContentMask = configuration.DataSetFieldContentMask;
            DataSetWriterId = configuration.DataSetWriterId;
            KeyFrameCount = configuration.KeyFrameCount;
            MessageSettings = CreateMessageSettings(configuration.MessageSettings);
            TransportSettings = CreateTransportSettings(configuration.TransportSettings);
            // The live-value variables are created here so that the diagnostics handler finds them
            // non-null and writes all four.
            Diagnostics = new PubSubDiagnosticsDataSetWriterModel()
            {
                LiveValues =
                {
                    MessageSequenceNumber = new BaseDataVariableModel<ushort>(),
                    StatusCode = new BaseDataVariableModel<StatusCode>(),
                    MajorVersion = new BaseDataVariableModel<uint>(),
                    MinorVersion = new BaseDataVariableModel<uint>(),
                }
            };
            Status = new PubSubStatusModel();

            NodeId[] propRoles;
            // The properties kept on the model exclude persist-only entries; role ids found in
            // them come back through propRoles.
            DataSetWriterProperties = ExtractDataSetWriterProperties(configuration, out propRoles);
            m_localeIds = localeIds;
            // An explicit roles argument wins over roles stored in the properties; with neither,
            // the roles are empty.
            m_roleIds = roles ?? propRoles;

            // Assigned before the PropertyChanged handler below is attached, so this assignment
            // does not trigger that handler; the next call creates the first writer explicitly.
            WriterGroup = writerGroup;
            Status.SetEnabled(configuration.Enabled);
            CreateDataSetWriter();
            // Cleared once the first writer exists, so later WriterGroup changes reach the
            // handler.
            Status.IsConfiguring = false;
            // On a WriterGroup change outside the configuring state, a non-null group gets a fresh
            // writer and a null group disposes the current one, saving its sequence state.
            PropertyChanged += (s, e) =>
            {
                if (e.PropertyName == nameof(WriterGroup) && !Status.IsConfiguring)
                {
                    if (WriterGroup != null)
                    {
                        CreateDataSetWriter();
                    }
                    else
                    {
                        DisposeDataSetWriter();
                    }
                }
            };
        }

        /// <summary>
        /// While configuring, WriterGroup changes are not acted on. Leaving the state does not
        /// rebuild, so a group set in between takes effect only with Update or a later group
        /// change.
        /// </summary>
        internal void EnterConfiguringState()
        {
            Status.IsConfiguring = true;
        }

        internal void LeaveConfiguringState()
        {
            Status.IsConfiguring = false;
        }

        /// <summary>
        /// Null configuration, an unset WriterGroup or a renamed writer throw. A different data
        /// set, or adding or removing a kind of settings, returns BadRequestNotAllowed. Settings
        /// are updated in order, so message settings that were updated stay changed if the
        /// transport update then fails.
        /// </summary>
        internal StatusCode Update(DataSetWriterDataType configuration, NodeId[] roles)
        {
            if (configuration == null)
            {
                throw new ArgumentNullException(nameof(configuration));
            }

            if (WriterGroup == null)
            {
                throw new InvalidOperationException($"{nameof(WriterGroup)} needs to be set before update.");
            }

            // A null name is accepted and keeps the current name.
            if (configuration.Name != null && configuration.Name != Name)
            {
                throw new InvalidOperationException("The name of a DataSetWriter cannot be changed.");
            }

            // The referenced data set is fixed; e.g. DataSetName "B" for a writer on "A" is
            // refused without any change.
            if (configuration.DataSetName != m_dataSet.Name)
            {
                return StatusCodes.BadRequestNotAllowed;
            }

            // Four cases: model and configuration both present delegate to Update; only one
            // present is not allowed; both absent go on.
            if (MessageSettings != null)
            {
                if (configuration.MessageSettings != null)
                {
                    StatusCode status = MessageSettings.Update(configuration.MessageSettings);
                    if (status.IsBad())
                    {
                        return status;
                    }
                }
                else
                {
                    return StatusCodes.BadRequestNotAllowed;
                }
            }
            else if (configuration.MessageSettings != null)
            {
                return StatusCodes.BadRequestNotAllowed;
            }

            // Same four cases as for the message settings, applied to the transport settings.
            if (TransportSettings != null)
            {
                if (configuration.TransportSettings != null)
                {
                    StatusCode status = TransportSettings.Update(configuration.TransportSettings);
                    if (status.IsBad())
                    {
                        return status;
                    }
                }
                else
                {
                    return StatusCodes.BadRequestNotAllowed;
                }
            }
            else if (configuration.TransportSettings != null)
            {
                return StatusCodes.BadRequestNotAllowed;
            }

            DataSetFieldContentMask = configuration.DataSetFieldContentMask;
            DataSetWriterId = configuration.DataSetWriterId;

            NodeId[] propRoles;
            DataSetWriterProperties = ExtractDataSetWriterProperties(configuration, out propRoles);

            KeyFrameCount = configuration.KeyFrameCount;
            // Unlike the constructor, a null roles argument here gives empty roles; roles found in
            // the properties are not used.
            m_roleIds = roles ?? Array.Empty<NodeId>();
            Status.SetEnabled(configuration.Enabled);

            // CreateDataSetWriter disposes the old writer first. So when creating the new one
            // fails, no live writer remains, and the exception becomes the returned status.
            try
            {
                CreateDataSetWriter();
            }
            catch (Exception e)
            {
                return new StatusCode(e);
            }

            return StatusCodes.Good;
        }

        /// <summary>
        /// Disposes any current writer, which saves its sequence state, and then resumes from that
        /// state when it matches the current data set. A rebuild on an unchanged data set version
        /// thus continues the numbering, and KeyFrameCount null is passed as 0.
        /// </summary>
        void CreateDataSetWriter()
        {
            DisposeDataSetWriter();

            UInt32 initialSequenceNumber = 0U;
            if (m_lastState != null && m_lastState.IsFor(m_dataSet))
            {
                initialSequenceNumber = m_lastState.NextSequenceNumber;
            }

            // The subscription is handed to the new writer and kept in m_source so that disposal
            // can read its next sequence number.
            var source = m_dataSet.Subscribe(KeyFrameCount ?? 0, initialSequenceNumber, m_localeIds, m_roleIds);
            var dataSetWriter = WriterGroup.CreateDataSetWriter(
                DataSetWriterId,
                Name,
                DataSetFieldContentMask,
                DataSetWriterProperties,
                TransportSettings?.ToDataType(),
                MessageSettings?.ToDataType(),
                source);
            // Paired with the unsubscribe in DisposeDataSetWriter, so a replaced writer no longer
            // updates these diagnostics.
            dataSetWriter.DiagnosticsUpdated += DataSetWriter_DiagnosticsUpdated;

            m_dataSetWriter = dataSetWriter;
            m_source = source;
            // Status tracks the live writer; it is set back to null when the writer is disposed.
            Status.PubSubElement = dataSetWriter;
        }

        /// <summary>
        /// Does nothing when no writer exists, so calling it again after Dispose or a null group is
        /// harmless.
        /// </summary>
        void DisposeDataSetWriter()
        {
            if (m_dataSetWriter != null)
            {
                m_dataSetWriter.DiagnosticsUpdated -= DataSetWriter_DiagnosticsUpdated;
                m_dataSetWriter.Dispose();
                // Taken after the writer is disposed and before m_source is cleared, since the
                // next sequence number is read from the source.
                m_lastState = new State()
                {
                    DataSetName = m_dataSet.Name,
                    ConfigurationVersion = m_dataSet.DataSetMetaData.ConfigurationVersion,
                    NextSequenceNumber = m_source.NextSequenceNumber,
                };

                m_dataSetWriter = null;
                Status.PubSubElement = null;
                m_source = null;
            }
        }

        /// <summary>
        /// All node updates are posted through the synchronization context instead of running in
        /// the raising call. Each live value is written only when its variable exists, since a
        /// model built from a template may lack them.
        /// </summary>
        private void DataSetWriter_DiagnosticsUpdated(object sender, DataSetWriterDiagnosticsEventArgs e)
        {
            m_synchronizationContext.Post(() =>
            {
                Diagnostics.Counters.FailedDataSetMessages.SetRawCounterValue(e.FailedDataSetMessagesCounter);
                Diagnostics.UpdateTotalCounters();
                // A missing version in the event is shown as 0 for both the major and minor
                // version.
                if (Diagnostics.LiveValues.MajorVersion != null) { Diagnostics.LiveValues.MajorVersion.Value = e.Version?.MajorVersion ?? 0u; }
                if (Diagnostics.LiveValues.MinorVersion != null) { Diagnostics.LiveValues.MinorVersion.Value = e.Version?.MinorVersion ?? 0u; }
                if (Diagnostics.LiveValues.StatusCode != null) { Diagnostics.LiveValues.StatusCode.Value = e.StatusCode; }
                if (Diagnostics.LiveValues.MessageSequenceNumber != null)
                {
                    // The event's sequence number is converted to 16 bits, and the conversion
                    // status is stored on the Value so that a lossy result is visible.
                    Diagnostics.LiveValues.MessageSequenceNumber.Value = DataSetMessage.SequenceNumberToUInt16(e.SequenceNumber, out StatusCode conversionStatus);
                    Diagnostics.LiveValues.MessageSequenceNumber.SetStatusCode("Value", conversionStatus);
                }
            });
        }

        /// <summary>
        /// Only JSON and UADP message settings map to a model. Any other type, or null, gives null,
        /// and Update then refuses any message settings later sent.
        /// </summary>
        private static DataSetWriterMessageModel CreateMessageSettings(DataSetWriterMessageDataType dataSetWriterDataType)
        {
            if (dataSetWriterDataType is JsonDataSetWriterMessageDataType jmsg)
            {
                return new JsonDataSetWriterMessageModel(jmsg);
            }
            else if (dataSetWriterDataType is UadpDataSetWriterMessageDataType umsg)
            {
                return new UadpDataSetWriterMessageModel(umsg);
            }
            return null;
        }

        /// <summary>
        /// Only broker transport settings map to a model; anything else gives null, and Update
        /// treats that as no transport settings.
        /// </summary>
        private DataSetWriterTransportModel CreateTransportSettings(DataSetWriterTransportDataType dataSetWriterTransportDataType)
        {
            if (dataSetWriterTransportDataType is BrokerDataSetWriterTransportDataType broker)
            {
                return new BrokerDataSetWriterTransportModel(broker);
            }
            return null;
        }

        /// <summary>
        /// Enabled is exported as the inverse of Status.IsDisabled, and a null KeyFrameCount is
        /// exported as 0.
        /// </summary>
        internal virtual DataSetWriterDataType ToDataType(PubSubDataTypeFlags flags)
        {
            var result = new DataSetWriterDataType
            {
                DataSetFieldContentMask = DataSetFieldContentMask,
                DataSetName = m_dataSet.Name,
                DataSetWriterId = DataSetWriterId,
                DataSetWriterProperties = GetDataSetWriterProperties(flags),
                Enabled = !Status.IsDisabled,
                KeyFrameCount = KeyFrameCount.GetValueOrDefault(),
                MessageSettings = MessageSettings?.ToDataType(),
                Name = Name,
                TransportSettings = TransportSettings?.ToDataType()
            };

            return result;
        }

        /// <summary>
        /// Adds the role ids under s_rolePermissionName only with IncludePersistOnlyData, the
        /// reverse of the stripping done in ExtractDataSetWriterProperties.
        /// </summary>
        private KeyValuePairCollection GetDataSetWriterProperties(PubSubDataTypeFlags flags)
        {
            KeyValuePairCollection result = (KeyValuePairCollection)DataSetWriterProperties;
            if (flags.HasFlag(PubSubDataTypeFlags.IncludePersistOnlyData))
            {
                result.Add(new KeyValuePair() { Key = s_rolePermissionName, Value = m_roleIds });
            }

            return result;
        }

        /// <summary>
        /// Namespace-0 keys starting with "persistonly-" are left out of the result. Of them, only
        /// s_rolePermissionName with a value that enumerates NodeIds sets propRoles, and a later
        /// match replaces an earlier one. Null properties give an empty array and empty roles.
        /// </summary>
        private KeyValuePair[] ExtractDataSetWriterProperties(
            DataSetWriterDataType configuration,
            out NodeId[] propRoles)
        {
            List<KeyValuePair> result = new List<KeyValuePair>();
            propRoles = Array.Empty<NodeId>();

            if (configuration.DataSetWriterProperties != null)
            {
                foreach (KeyValuePair item in (List<KeyValuePair>)configuration.DataSetWriterProperties)
                {
                    // Keys in other namespaces are kept even when their name starts with
                    // "persistonly-".
                    if (item.Key.NamespaceIndex == 0 && item.Key.Name.StartsWith("persistonly-"))
                    {
                        if (item.Key == s_rolePermissionName && item.Value.Value is IEnumerable<NodeId> roles)
                        {
                            propRoles = roles.ToArray();
                        }
                    }
                    else
                    {
                        result.Add(item);
                    }
                }
            }

            return result.ToArray();
        }

        /// <inheritdoc/>
        public void Dispose()
        {
            m_synchronizationContext?.Dispose();
            Status.Dispose();
            DisposeDataSetWriter();
        }

        /// <remarks />
        public DataSetWriterModel() : this(null)
        {
        }

        /// <remarks />
        public DataSetWriterModel(DataSetWriterModel template, DummyArgument dummy = null) : base(template, null)
        {
            // The parameterless path creates only Status; without a data set or writer group no
            // live writer is created.
            if (template == null)
            {
                Status = new PubSubStatusModel();
                return;
            }

            // Copies configuration values but not the name, data set, writer group or live writer.
            // The properties array is a shallow clone, and the settings are copied as the base
            // message and transport model types.
            DataSetFieldContentMask = template.DataSetFieldContentMask;
            DataSetWriterId = template.DataSetWriterId;
            DataSetWriterProperties = template.DataSetWriterProperties?.Clone() as KeyValuePair[];

            if (template.Diagnostics != null)
            {
                Diagnostics = new PubSubDiagnosticsDataSetWriterModel(template.Diagnostics, null);
            }

            if (template.KeyFrameCount.HasValue)
            {
                KeyFrameCount = template.KeyFrameCount;
            }

            if (template.MessageSettings != null)
            {
                MessageSettings = new DataSetWriterMessageModel(template.MessageSettings, null);
            }

            Status = new PubSubStatusModel(template.Status);

            if (template.TransportSettings != null)
            {
                TransportSettings = new DataSetWriterTransportModel(template.TransportSettings, null);
            }
        }

        /// <remarks />
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public DataSetFieldContentMask DataSetFieldContentMask
        {
            get => m_DataSetFieldContentMask;
            set => SetField(ref m_DataSetFieldContentMask, value);
        }

        /// <remarks />
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public UInt16 DataSetWriterId
        {
            get => m_DataSetWriterId;
            set => SetField(ref m_DataSetWriterId, value);
        }

        /// <remarks />
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public KeyValuePair[] DataSetWriterProperties
        {
            get => m_DataSetWriterProperties;
            set => SetField(ref m_DataSetWriterProperties, value);
        }

        /// <remarks />
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public PubSubDiagnosticsDataSetWriterModel Diagnostics { get; set; }

        /// <remarks />
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public UInt32? KeyFrameCount
        {
            get => m_KeyFrameCount;
            set => SetField(ref m_KeyFrameCount, value);
        }

        /// <remarks />
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public DataSetWriterMessageModel MessageSettings { get; set; }

        /// <remarks />
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public PubSubStatusModel Status { get; set; }

        /// <remarks />
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public DataSetWriterTransportModel TransportSettings { get; set; }
    }
}
