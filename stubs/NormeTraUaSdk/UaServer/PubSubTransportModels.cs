// Stand-in for the SDK's generated PubSub transport and message setting models that the server's
// connection, group, writer and reader models build from configuration: one property per field of
// the data type, conversion from and to the data type, and Update from a data type of the same kind.
using System;
using NormeTra.UaBase;

namespace NormeTra.UaServer
{
    [UaTypeDefinition(NodeId = 15064, NamespaceUri = Namespaces.OpcUa)]
    public class DatagramConnectionTransportModel : ConnectionTransportModel
    {
        private NetworkAddressDataType m_DiscoveryAddress;
        private uint m_DiscoveryAnnounceRate;
        private uint m_DiscoveryMaxMessageSize;
        private string m_QosCategory;
        private ExtensionObject[] m_DatagramQos;
        private bool m_version2;

        public DatagramConnectionTransportModel() : this((DatagramConnectionTransportModel)null) { }
        public DatagramConnectionTransportModel(DatagramConnectionTransportModel template, DummyArgument dummy = null) : base(template)
        {
            if (template == null) return;
            DiscoveryAddress = template.DiscoveryAddress;
            DiscoveryAnnounceRate = template.DiscoveryAnnounceRate;
            DiscoveryMaxMessageSize = template.DiscoveryMaxMessageSize;
            QosCategory = template.QosCategory;
            DatagramQos = template.DatagramQos;
            m_version2 = template.m_version2;
        }
        internal DatagramConnectionTransportModel(DatagramConnectionTransportDataType configuration) : this((DatagramConnectionTransportModel)null) { Update(configuration); }
        internal DatagramConnectionTransportModel(DatagramConnectionTransport2DataType configuration) : this((DatagramConnectionTransportModel)null) { Update(configuration); }

        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public NetworkAddressDataType DiscoveryAddress { get => m_DiscoveryAddress; set => SetField(ref m_DiscoveryAddress, value, nameof(DiscoveryAddress)); }
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public uint DiscoveryAnnounceRate { get => m_DiscoveryAnnounceRate; set => SetField(ref m_DiscoveryAnnounceRate, value, nameof(DiscoveryAnnounceRate)); }
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public uint DiscoveryMaxMessageSize { get => m_DiscoveryMaxMessageSize; set => SetField(ref m_DiscoveryMaxMessageSize, value, nameof(DiscoveryMaxMessageSize)); }
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public string QosCategory { get => m_QosCategory; set => SetField(ref m_QosCategory, value, nameof(QosCategory)); }
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public ExtensionObject[] DatagramQos { get => m_DatagramQos; set => SetField(ref m_DatagramQos, value, nameof(DatagramQos)); }

        internal override StatusCode Update(ConnectionTransportDataType settings)
        {
            if (settings is DatagramConnectionTransport2DataType v2)
            {
                DiscoveryAddress = v2.DiscoveryAddress;
                DiscoveryAnnounceRate = v2.DiscoveryAnnounceRate;
                DiscoveryMaxMessageSize = v2.DiscoveryMaxMessageSize;
                QosCategory = v2.QosCategory;
                DatagramQos = v2.DatagramQos;
                m_version2 = true;
                return StatusCodes.Good;
            }
            if (settings is DatagramConnectionTransportDataType v1)
            {
                DiscoveryAddress = v1.DiscoveryAddress;
                m_version2 = false;
                return StatusCodes.Good;
            }
            return StatusCodes.BadRequestNotAllowed;
        }

        internal override ConnectionTransportDataType ToDataType()
        {
            if (m_version2) return new DatagramConnectionTransport2DataType { DiscoveryAddress = DiscoveryAddress, DiscoveryAnnounceRate = DiscoveryAnnounceRate, DiscoveryMaxMessageSize = DiscoveryMaxMessageSize, QosCategory = QosCategory, DatagramQos = DatagramQos };
            return new DatagramConnectionTransportDataType { DiscoveryAddress = DiscoveryAddress };
        }
    }

    [UaTypeDefinition(NodeId = 21133, NamespaceUri = Namespaces.OpcUa)]
    public class DatagramWriterGroupTransportModel : WriterGroupTransportModel
    {
        private byte m_MessageRepeatCount;
        private double m_MessageRepeatDelay;
        private NetworkAddressDataType m_Address;
        private string m_QosCategory;
        private ExtensionObject[] m_DatagramQos;
        private uint m_DiscoveryAnnounceRate;
        private string m_Topic;
        private bool m_version2;

        public DatagramWriterGroupTransportModel() : this((DatagramWriterGroupTransportModel)null) { }
        public DatagramWriterGroupTransportModel(DatagramWriterGroupTransportModel template, DummyArgument dummy = null) : base(template)
        {
            if (template == null) return;
            MessageRepeatCount = template.MessageRepeatCount;
            MessageRepeatDelay = template.MessageRepeatDelay;
            Address = template.Address;
            QosCategory = template.QosCategory;
            DatagramQos = template.DatagramQos;
            DiscoveryAnnounceRate = template.DiscoveryAnnounceRate;
            Topic = template.Topic;
            m_version2 = template.m_version2;
        }
        internal DatagramWriterGroupTransportModel(DatagramWriterGroupTransportDataType configuration) : this((DatagramWriterGroupTransportModel)null) { Update(configuration); }
        internal DatagramWriterGroupTransportModel(DatagramWriterGroupTransport2DataType configuration) : this((DatagramWriterGroupTransportModel)null) { Update(configuration); }

        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public byte MessageRepeatCount { get => m_MessageRepeatCount; set => SetField(ref m_MessageRepeatCount, value, nameof(MessageRepeatCount)); }
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public double MessageRepeatDelay { get => m_MessageRepeatDelay; set => SetField(ref m_MessageRepeatDelay, value, nameof(MessageRepeatDelay)); }
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public NetworkAddressDataType Address { get => m_Address; set => SetField(ref m_Address, value, nameof(Address)); }
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public string QosCategory { get => m_QosCategory; set => SetField(ref m_QosCategory, value, nameof(QosCategory)); }
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public ExtensionObject[] DatagramQos { get => m_DatagramQos; set => SetField(ref m_DatagramQos, value, nameof(DatagramQos)); }
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public uint DiscoveryAnnounceRate { get => m_DiscoveryAnnounceRate; set => SetField(ref m_DiscoveryAnnounceRate, value, nameof(DiscoveryAnnounceRate)); }
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public string Topic { get => m_Topic; set => SetField(ref m_Topic, value, nameof(Topic)); }

        internal override StatusCode Update(WriterGroupTransportDataType settings)
        {
            if (settings is DatagramWriterGroupTransport2DataType v2)
            {
                MessageRepeatCount = v2.MessageRepeatCount;
                MessageRepeatDelay = v2.MessageRepeatDelay;
                Address = v2.Address;
                QosCategory = v2.QosCategory;
                DatagramQos = v2.DatagramQos;
                DiscoveryAnnounceRate = v2.DiscoveryAnnounceRate;
                Topic = v2.Topic;
                m_version2 = true;
                return StatusCodes.Good;
            }
            if (settings is DatagramWriterGroupTransportDataType v1)
            {
                MessageRepeatCount = v1.MessageRepeatCount;
                MessageRepeatDelay = v1.MessageRepeatDelay;
                m_version2 = false;
                return StatusCodes.Good;
            }
            return StatusCodes.BadRequestNotAllowed;
        }

        internal override WriterGroupTransportDataType ToDataType()
        {
            if (m_version2) return new DatagramWriterGroupTransport2DataType { MessageRepeatCount = MessageRepeatCount, MessageRepeatDelay = MessageRepeatDelay, Address = Address, QosCategory = QosCategory, DatagramQos = DatagramQos, DiscoveryAnnounceRate = DiscoveryAnnounceRate, Topic = Topic };
            return new DatagramWriterGroupTransportDataType { MessageRepeatCount = MessageRepeatCount, MessageRepeatDelay = MessageRepeatDelay };
        }
    }

    [UaTypeDefinition(NodeId = 21136, NamespaceUri = Namespaces.OpcUa)]
    public class BrokerWriterGroupTransportModel : WriterGroupTransportModel
    {
        private string m_QueueName;
        private string m_ResourceUri;
        private string m_AuthenticationProfileUri;
        private BrokerTransportQualityOfService m_RequestedDeliveryGuarantee;

        public BrokerWriterGroupTransportModel() : this((BrokerWriterGroupTransportModel)null) { }
        public BrokerWriterGroupTransportModel(BrokerWriterGroupTransportModel template, DummyArgument dummy = null) : base(template)
        {
            if (template == null) return;
            QueueName = template.QueueName;
            ResourceUri = template.ResourceUri;
            AuthenticationProfileUri = template.AuthenticationProfileUri;
            RequestedDeliveryGuarantee = template.RequestedDeliveryGuarantee;
        }
        internal BrokerWriterGroupTransportModel(BrokerWriterGroupTransportDataType configuration) : this((BrokerWriterGroupTransportModel)null) { Update(configuration); }

        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public string QueueName { get => m_QueueName; set => SetField(ref m_QueueName, value, nameof(QueueName)); }
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public string ResourceUri { get => m_ResourceUri; set => SetField(ref m_ResourceUri, value, nameof(ResourceUri)); }
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public string AuthenticationProfileUri { get => m_AuthenticationProfileUri; set => SetField(ref m_AuthenticationProfileUri, value, nameof(AuthenticationProfileUri)); }
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public BrokerTransportQualityOfService RequestedDeliveryGuarantee { get => m_RequestedDeliveryGuarantee; set => SetField(ref m_RequestedDeliveryGuarantee, value, nameof(RequestedDeliveryGuarantee)); }

        internal override StatusCode Update(WriterGroupTransportDataType settings)
        {
            if (settings is BrokerWriterGroupTransportDataType v1)
            {
                QueueName = v1.QueueName;
                ResourceUri = v1.ResourceUri;
                AuthenticationProfileUri = v1.AuthenticationProfileUri;
                RequestedDeliveryGuarantee = v1.RequestedDeliveryGuarantee;
                return StatusCodes.Good;
            }
            return StatusCodes.BadRequestNotAllowed;
        }

        internal override WriterGroupTransportDataType ToDataType()
        {
            return new BrokerWriterGroupTransportDataType { QueueName = QueueName, ResourceUri = ResourceUri, AuthenticationProfileUri = AuthenticationProfileUri, RequestedDeliveryGuarantee = RequestedDeliveryGuarantee };
        }
    }

    [UaTypeDefinition(NodeId = 21105, NamespaceUri = Namespaces.OpcUa)]
    public class UadpWriterGroupMessageModel : WriterGroupMessageModel
    {
        private uint m_GroupVersion;
        private DataSetOrderingType m_DataSetOrdering;
        private UadpNetworkMessageContentMask m_NetworkMessageContentMask;
        private double m_SamplingOffset;
        private double[] m_PublishingOffset;

        public UadpWriterGroupMessageModel() : this((UadpWriterGroupMessageModel)null) { }
        public UadpWriterGroupMessageModel(UadpWriterGroupMessageModel template, DummyArgument dummy = null) : base(template)
        {
            if (template == null) return;
            GroupVersion = template.GroupVersion;
            DataSetOrdering = template.DataSetOrdering;
            NetworkMessageContentMask = template.NetworkMessageContentMask;
            SamplingOffset = template.SamplingOffset;
            PublishingOffset = template.PublishingOffset;
        }
        internal UadpWriterGroupMessageModel(UadpWriterGroupMessageDataType configuration) : this((UadpWriterGroupMessageModel)null) { Update(configuration); }

        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public uint GroupVersion { get => m_GroupVersion; set => SetField(ref m_GroupVersion, value, nameof(GroupVersion)); }
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public DataSetOrderingType DataSetOrdering { get => m_DataSetOrdering; set => SetField(ref m_DataSetOrdering, value, nameof(DataSetOrdering)); }
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public UadpNetworkMessageContentMask NetworkMessageContentMask { get => m_NetworkMessageContentMask; set => SetField(ref m_NetworkMessageContentMask, value, nameof(NetworkMessageContentMask)); }
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public double SamplingOffset { get => m_SamplingOffset; set => SetField(ref m_SamplingOffset, value, nameof(SamplingOffset)); }
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public double[] PublishingOffset { get => m_PublishingOffset; set => SetField(ref m_PublishingOffset, value, nameof(PublishingOffset)); }

        internal override StatusCode Update(WriterGroupMessageDataType settings)
        {
            if (settings is UadpWriterGroupMessageDataType v1)
            {
                GroupVersion = v1.GroupVersion;
                DataSetOrdering = v1.DataSetOrdering;
                NetworkMessageContentMask = v1.NetworkMessageContentMask;
                SamplingOffset = v1.SamplingOffset;
                PublishingOffset = v1.PublishingOffset;
                return StatusCodes.Good;
            }
            return StatusCodes.BadRequestNotAllowed;
        }

        internal override WriterGroupMessageDataType ToDataType()
        {
            return new UadpWriterGroupMessageDataType { GroupVersion = GroupVersion, DataSetOrdering = DataSetOrdering, NetworkMessageContentMask = NetworkMessageContentMask, SamplingOffset = SamplingOffset, PublishingOffset = PublishingOffset };
        }
    }

    [UaTypeDefinition(NodeId = 21111, NamespaceUri = Namespaces.OpcUa)]
    public class UadpDataSetWriterMessageModel : DataSetWriterMessageModel
    {
        private UadpDataSetMessageContentMask m_DataSetMessageContentMask;
        private ushort m_ConfiguredSize;
        private ushort m_NetworkMessageNumber;
        private ushort m_DataSetOffset;

        public UadpDataSetWriterMessageModel() : this((UadpDataSetWriterMessageModel)null) { }
        public UadpDataSetWriterMessageModel(UadpDataSetWriterMessageModel template, DummyArgument dummy = null) : base(template)
        {
            if (template == null) return;
            DataSetMessageContentMask = template.DataSetMessageContentMask;
            ConfiguredSize = template.ConfiguredSize;
            NetworkMessageNumber = template.NetworkMessageNumber;
            DataSetOffset = template.DataSetOffset;
        }
        internal UadpDataSetWriterMessageModel(UadpDataSetWriterMessageDataType configuration) : this((UadpDataSetWriterMessageModel)null) { Update(configuration); }

        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public UadpDataSetMessageContentMask DataSetMessageContentMask { get => m_DataSetMessageContentMask; set => SetField(ref m_DataSetMessageContentMask, value, nameof(DataSetMessageContentMask)); }
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public ushort ConfiguredSize { get => m_ConfiguredSize; set => SetField(ref m_ConfiguredSize, value, nameof(ConfiguredSize)); }
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public ushort NetworkMessageNumber { get => m_NetworkMessageNumber; set => SetField(ref m_NetworkMessageNumber, value, nameof(NetworkMessageNumber)); }
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public ushort DataSetOffset { get => m_DataSetOffset; set => SetField(ref m_DataSetOffset, value, nameof(DataSetOffset)); }

        internal override StatusCode Update(DataSetWriterMessageDataType settings)
        {
            if (settings is UadpDataSetWriterMessageDataType v1)
            {
                DataSetMessageContentMask = v1.DataSetMessageContentMask;
                ConfiguredSize = v1.ConfiguredSize;
                NetworkMessageNumber = v1.NetworkMessageNumber;
                DataSetOffset = v1.DataSetOffset;
                return StatusCodes.Good;
            }
            return StatusCodes.BadRequestNotAllowed;
        }

        internal override DataSetWriterMessageDataType ToDataType()
        {
            return new UadpDataSetWriterMessageDataType { DataSetMessageContentMask = DataSetMessageContentMask, ConfiguredSize = ConfiguredSize, NetworkMessageNumber = NetworkMessageNumber, DataSetOffset = DataSetOffset };
        }
    }

    [UaTypeDefinition(NodeId = 21138, NamespaceUri = Namespaces.OpcUa)]
    public class BrokerDataSetWriterTransportModel : DataSetWriterTransportModel
    {
        private string m_QueueName;
        private string m_ResourceUri;
        private string m_AuthenticationProfileUri;
        private BrokerTransportQualityOfService m_RequestedDeliveryGuarantee;
        private string m_MetaDataQueueName;
        private double m_MetaDataUpdateTime;

        public BrokerDataSetWriterTransportModel() : this((BrokerDataSetWriterTransportModel)null) { }
        public BrokerDataSetWriterTransportModel(BrokerDataSetWriterTransportModel template, DummyArgument dummy = null) : base(template)
        {
            if (template == null) return;
            QueueName = template.QueueName;
            ResourceUri = template.ResourceUri;
            AuthenticationProfileUri = template.AuthenticationProfileUri;
            RequestedDeliveryGuarantee = template.RequestedDeliveryGuarantee;
            MetaDataQueueName = template.MetaDataQueueName;
            MetaDataUpdateTime = template.MetaDataUpdateTime;
        }
        internal BrokerDataSetWriterTransportModel(BrokerDataSetWriterTransportDataType configuration) : this((BrokerDataSetWriterTransportModel)null) { Update(configuration); }

        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public string QueueName { get => m_QueueName; set => SetField(ref m_QueueName, value, nameof(QueueName)); }
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public string ResourceUri { get => m_ResourceUri; set => SetField(ref m_ResourceUri, value, nameof(ResourceUri)); }
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public string AuthenticationProfileUri { get => m_AuthenticationProfileUri; set => SetField(ref m_AuthenticationProfileUri, value, nameof(AuthenticationProfileUri)); }
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public BrokerTransportQualityOfService RequestedDeliveryGuarantee { get => m_RequestedDeliveryGuarantee; set => SetField(ref m_RequestedDeliveryGuarantee, value, nameof(RequestedDeliveryGuarantee)); }
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public string MetaDataQueueName { get => m_MetaDataQueueName; set => SetField(ref m_MetaDataQueueName, value, nameof(MetaDataQueueName)); }
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public double MetaDataUpdateTime { get => m_MetaDataUpdateTime; set => SetField(ref m_MetaDataUpdateTime, value, nameof(MetaDataUpdateTime)); }

        internal override StatusCode Update(DataSetWriterTransportDataType settings)
        {
            if (settings is BrokerDataSetWriterTransportDataType v1)
            {
                QueueName = v1.QueueName;
                ResourceUri = v1.ResourceUri;
                AuthenticationProfileUri = v1.AuthenticationProfileUri;
                RequestedDeliveryGuarantee = v1.RequestedDeliveryGuarantee;
                MetaDataQueueName = v1.MetaDataQueueName;
                MetaDataUpdateTime = v1.MetaDataUpdateTime;
                return StatusCodes.Good;
            }
            return StatusCodes.BadRequestNotAllowed;
        }

        internal override DataSetWriterTransportDataType ToDataType()
        {
            return new BrokerDataSetWriterTransportDataType { QueueName = QueueName, ResourceUri = ResourceUri, AuthenticationProfileUri = AuthenticationProfileUri, RequestedDeliveryGuarantee = RequestedDeliveryGuarantee, MetaDataQueueName = MetaDataQueueName, MetaDataUpdateTime = MetaDataUpdateTime };
        }
    }

    [UaTypeDefinition(NodeId = 23842, NamespaceUri = Namespaces.OpcUa)]
    public class DatagramDataSetReaderTransportModel : DataSetReaderTransportModel
    {
        private NetworkAddressDataType m_Address;
        private string m_QosCategory;
        private ExtensionObject[] m_DatagramQos;
        private string m_Topic;

        public DatagramDataSetReaderTransportModel() : this((DatagramDataSetReaderTransportModel)null) { }
        public DatagramDataSetReaderTransportModel(DatagramDataSetReaderTransportModel template, DummyArgument dummy = null) : base(template)
        {
            if (template == null) return;
            Address = template.Address;
            QosCategory = template.QosCategory;
            DatagramQos = template.DatagramQos;
            Topic = template.Topic;
        }
        internal DatagramDataSetReaderTransportModel(DatagramDataSetReaderTransportDataType configuration) : this((DatagramDataSetReaderTransportModel)null) { Update(configuration); }

        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public NetworkAddressDataType Address { get => m_Address; set => SetField(ref m_Address, value, nameof(Address)); }
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public string QosCategory { get => m_QosCategory; set => SetField(ref m_QosCategory, value, nameof(QosCategory)); }
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public ExtensionObject[] DatagramQos { get => m_DatagramQos; set => SetField(ref m_DatagramQos, value, nameof(DatagramQos)); }
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public string Topic { get => m_Topic; set => SetField(ref m_Topic, value, nameof(Topic)); }

        internal override StatusCode Update(DataSetReaderTransportDataType settings)
        {
            if (settings is DatagramDataSetReaderTransportDataType v1)
            {
                Address = v1.Address;
                QosCategory = v1.QosCategory;
                DatagramQos = v1.DatagramQos;
                Topic = v1.Topic;
                return StatusCodes.Good;
            }
            return StatusCodes.BadRequestNotAllowed;
        }

        internal override DataSetReaderTransportDataType ToDataType()
        {
            return new DatagramDataSetReaderTransportDataType { Address = Address, QosCategory = QosCategory, DatagramQos = DatagramQos, Topic = Topic };
        }
    }

    [UaTypeDefinition(NodeId = 21116, NamespaceUri = Namespaces.OpcUa)]
    public class UadpDataSetReaderMessageModel : DataSetReaderMessageModel
    {
        private uint m_GroupVersion;
        private ushort m_NetworkMessageNumber;
        private ushort m_DataSetOffset;
        private Guid m_DataSetClassId;
        private UadpNetworkMessageContentMask m_NetworkMessageContentMask;
        private UadpDataSetMessageContentMask m_DataSetMessageContentMask;
        private double m_PublishingInterval;
        private double m_ReceiveOffset;
        private double m_ProcessingOffset;

        public UadpDataSetReaderMessageModel() : this((UadpDataSetReaderMessageModel)null) { }
        public UadpDataSetReaderMessageModel(UadpDataSetReaderMessageModel template, DummyArgument dummy = null) : base(template)
        {
            if (template == null) return;
            GroupVersion = template.GroupVersion;
            NetworkMessageNumber = template.NetworkMessageNumber;
            DataSetOffset = template.DataSetOffset;
            DataSetClassId = template.DataSetClassId;
            NetworkMessageContentMask = template.NetworkMessageContentMask;
            DataSetMessageContentMask = template.DataSetMessageContentMask;
            PublishingInterval = template.PublishingInterval;
            ReceiveOffset = template.ReceiveOffset;
            ProcessingOffset = template.ProcessingOffset;
        }
        internal UadpDataSetReaderMessageModel(UadpDataSetReaderMessageDataType configuration) : this((UadpDataSetReaderMessageModel)null) { Update(configuration); }

        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public uint GroupVersion { get => m_GroupVersion; set => SetField(ref m_GroupVersion, value, nameof(GroupVersion)); }
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public ushort NetworkMessageNumber { get => m_NetworkMessageNumber; set => SetField(ref m_NetworkMessageNumber, value, nameof(NetworkMessageNumber)); }
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public ushort DataSetOffset { get => m_DataSetOffset; set => SetField(ref m_DataSetOffset, value, nameof(DataSetOffset)); }
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public Guid DataSetClassId { get => m_DataSetClassId; set => SetField(ref m_DataSetClassId, value, nameof(DataSetClassId)); }
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public UadpNetworkMessageContentMask NetworkMessageContentMask { get => m_NetworkMessageContentMask; set => SetField(ref m_NetworkMessageContentMask, value, nameof(NetworkMessageContentMask)); }
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public UadpDataSetMessageContentMask DataSetMessageContentMask { get => m_DataSetMessageContentMask; set => SetField(ref m_DataSetMessageContentMask, value, nameof(DataSetMessageContentMask)); }
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public double PublishingInterval { get => m_PublishingInterval; set => SetField(ref m_PublishingInterval, value, nameof(PublishingInterval)); }
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public double ReceiveOffset { get => m_ReceiveOffset; set => SetField(ref m_ReceiveOffset, value, nameof(ReceiveOffset)); }
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public double ProcessingOffset { get => m_ProcessingOffset; set => SetField(ref m_ProcessingOffset, value, nameof(ProcessingOffset)); }

        internal override StatusCode Update(DataSetReaderMessageDataType settings)
        {
            if (settings is UadpDataSetReaderMessageDataType v1)
            {
                GroupVersion = v1.GroupVersion;
                NetworkMessageNumber = v1.NetworkMessageNumber;
                DataSetOffset = v1.DataSetOffset;
                DataSetClassId = v1.DataSetClassId;
                NetworkMessageContentMask = v1.NetworkMessageContentMask;
                DataSetMessageContentMask = v1.DataSetMessageContentMask;
                PublishingInterval = v1.PublishingInterval;
                ReceiveOffset = v1.ReceiveOffset;
                ProcessingOffset = v1.ProcessingOffset;
                return StatusCodes.Good;
            }
            return StatusCodes.BadRequestNotAllowed;
        }

        internal override DataSetReaderMessageDataType ToDataType()
        {
            return new UadpDataSetReaderMessageDataType { GroupVersion = GroupVersion, NetworkMessageNumber = NetworkMessageNumber, DataSetOffset = DataSetOffset, DataSetClassId = DataSetClassId, NetworkMessageContentMask = NetworkMessageContentMask, DataSetMessageContentMask = DataSetMessageContentMask, PublishingInterval = PublishingInterval, ReceiveOffset = ReceiveOffset, ProcessingOffset = ProcessingOffset };
        }
    }

}
