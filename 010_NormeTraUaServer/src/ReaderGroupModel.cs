#region Using Directives

using System;
using System.Collections.Generic;
using System.Threading;
using System.Threading.Tasks;
using System.Collections;
using System.Collections.Specialized;
using System.Linq;
using NormeTra.UaBase;

#endregion

namespace NormeTra.UaServer
{
    #region ReaderGroupType Class
    #if (!OPCUA_EXCLUDE_ReaderGroupType)
    /// <summary>
    /// Stores an instance of the ReaderGroupType ObjectType.
    /// </summary>
    [UaTypeDefinition(NodeId = ObjectTypes.ReaderGroupType, NamespaceUri = Namespaces.OpcUa)]
    [UaAutoNodeVersion]
    public class ReaderGroupModel : PubSubGroupModel, INotifyCollectionChanged, IEnumerable<DataSetReaderModel>, IDisposable, IMethodDispatcher
    {
        #region Declarations

        private readonly SynchronizationContextPoster m_synchronizationContext;
        private readonly IDataSetLocator m_locator;
        private readonly IPubSubVariableService m_variableService;
        private readonly MessageContext m_messageContext;
        private readonly IPubSubSecurityGroupProvider m_securityProvider;

        private IReaderGroup m_readerGroup;
        private readonly List<DataSetReaderModel> m_readers = new List<DataSetReaderModel>();

        #endregion

        #region Constructors

        /// <exclude />
        internal ReaderGroupModel(IPubSubConnection connection, string parentPath, ReaderGroupDataType configuration, MessageContext messageContext, IDataSetLocator locator, IPubSubVariableService variableService, IPubSubSecurityGroupProvider securityProvider)
            : base(connection, parentPath, configuration, securityProvider)
        {
            if (messageContext == null) throw new ArgumentNullException(nameof(messageContext));
            if (parentPath == null) throw new ArgumentNullException(nameof(parentPath));
            if (locator == null) throw new ArgumentNullException(nameof(locator));
            if (variableService == null) throw new ArgumentNullException(nameof(variableService));

            m_synchronizationContext = SynchronizationContextPoster.Create();
            m_locator = locator;
            m_variableService = variableService;
            m_messageContext = messageContext;
            m_securityProvider = securityProvider;

            Diagnostics = new PubSubDiagnosticsReaderGroupModel()
            {
                Counters =
                {
                    ReceivedInvalidNetworkMessages = new PubSubDiagnosticsCounterModel(),
                    DecryptionErrors = new PubSubDiagnosticsCounterModel()
                }
            };

            Status.PropertyChanged += (s, e) =>
            {
                if (e.PropertyName == nameof(PubSubStatusModel.ReducedState))
                {
                    PropagateState();
                }
            };

            Connection = connection;
            Status.SetEnabled(configuration.Enabled);

            CreateReaderGroup();

            Status.IsConfiguring = false;

            PropertyChanged += (s, e) =>
            {
                if (e.PropertyName == nameof(Connection))
                {
                    if (!Status.IsConfiguring)
                    {
                        if (Connection != null)
                        {
                            CreateReaderGroup();
                        }
                        else
                        {
                            DisposeReaderGroup();
                        }
                    }
                }
            };
        }

        /// <exclude />
        public ReaderGroupModel() : this(null)
        {
        }

        /// <exclude />
        public ReaderGroupModel(ReaderGroupModel template, DummyArgument dummy = null) : base(template, null)
        {
            if (template != null)
            {
                if (template.Diagnostics != null)
                {
                    Diagnostics = new PubSubDiagnosticsReaderGroupModel(template.Diagnostics, null);
                }

                if (template.MessageSettings != null)
                {
                    MessageSettings = new ReaderGroupMessageModel(template.MessageSettings, null);
                }

                if (template.TransportSettings != null)
                {
                    TransportSettings = new ReaderGroupTransportModel(template.TransportSettings, null);
                }
            }
        }

        /// <exclude />
        internal StatusCode Update(ReaderGroupDataType configuration)
        {
            if (configuration == null) throw new ArgumentNullException(nameof(configuration));

            if (Connection == null)
            {
                throw new InvalidOperationException("The Connection needs to be set before update.");
            }

            if (configuration.Name != null && configuration.Name != Name)
            {
                throw new InvalidOperationException("The name of the WriterGroup cannot be changed.");
            }

            var result = base.Update(configuration);

            if (result.IsBad()) return result;

            Status.SetEnabled(configuration.Enabled);

            try
            {
                CreateReaderGroup();
            }
            catch (Exception e)
            {
                return new StatusCode(e);
            }

            return StatusCodes.Good;
        }

        /// <exclude />
        private void CreateReaderGroup()
        {
            DisposeReaderGroup();

            var context = new MessageContext(m_messageContext)
            {
                MaxMessageSize = (int)MaxNetworkMessageSize
            };
            var readerGroup = Connection.CreateReaderGroup(context, SecurityMode, SecurityGroup);
            readerGroup.DiagnosticsUpdated += ReaderGroup_DiagnosticsUpdated;
            m_readerGroup = readerGroup;

            PropagateReaderGroup();

            Status.PubSubElement = readerGroup;
        }

        /// <exclude />
        private void DisposeReaderGroup()
        {
            if (m_readerGroup != null)
            {
                m_readerGroup.DiagnosticsUpdated -= ReaderGroup_DiagnosticsUpdated;
                m_readerGroup.Dispose();
                m_readerGroup = null;
                Status.PubSubElement = null;
            }
        }

        /// <exclude />
        private void ReaderGroup_DiagnosticsUpdated(object sender, ReaderGroupDiagnosticsEventArgs e)
        {
            m_synchronizationContext.Post(_ =>
            {
                Diagnostics.Counters.DecryptionErrors.SetRawCounterValue(e.DecryptionErrorsCounter);
                Diagnostics.Counters.ReceivedInvalidNetworkMessages.SetRawCounterValue(e.ReceivedInvalidNetworkMessagesCounter);
                Diagnostics.Counters.ReceivedNetworkMessages.SetRawCounterValue(e.ReceivedNetworkMessagesCounter);
                Diagnostics.UpdateTotalCounters();
            }, null);
        }

        private void PropagateReaderGroup()
        {
            foreach (var reader in m_readers)
            {
                reader.ReaderGroup = m_readerGroup;
            }
        }

        private void PropagateState()
        {
            var enabled = Status.ReducedState == ReducedPubSubState.Enabled;

            foreach (var reader in m_readers)
            {
                reader.Status.IsParentEnabled = enabled;
            }
        }

        /// <exclude />
        internal ReaderGroupDataType ToDataType(PubSubDataTypeFlags flags)
        {
            var readers = (flags & PubSubDataTypeFlags.IncludeChildren) != 0
                ? new DataSetReaderDataTypeCollection(m_readers.Select((w) => w.ToDataType(flags)))
                : null;

            var model = new ReaderGroupDataType
            {
                DataSetReaders = readers,

                Enabled = !Status.IsDisabled,
                GroupProperties = (KeyValuePairCollection)GroupProperties,
                MaxNetworkMessageSize = MaxNetworkMessageSize,
                Name = Name,
                SecurityGroupId = SecurityGroupId,
                SecurityKeyServices = (EndpointDescriptionCollection)SecurityKeyServices,
                SecurityMode = SecurityMode,

                MessageSettings = MessageSettings?.ToDataType(),
                TransportSettings = TransportSettings?.ToDataType()
            };

            return model;
        }
        #endregion

        #region Collection<WriterGroupModel> Members
        public event NotifyCollectionChangedEventHandler CollectionChanged;
        public IEnumerator<DataSetReaderModel> GetEnumerator() => m_readers.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => m_readers.GetEnumerator();
        #endregion

        #region Public Methods

        internal bool RemoveReader(string name)
        {
            var reader = m_readers.FirstOrDefault((w) => w.Name == name);

            if (reader != null)
            {
                RemoveReader(reader);
                return true;
            }

            return false;
        }

        private void RemoveReader(DataSetReaderModel reader)
        {
            if (m_readers.Remove(reader))
            {
                CollectionChanged?.Invoke(this, new NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Remove, reader));
            }

            reader.Dispose();
        }

        internal bool IsMatch(ReaderGroupDataType group)
        {
            if (SecurityMode != group.SecurityMode) return false;
            if (!String.IsNullOrEmpty(SecurityGroupId) || !String.IsNullOrEmpty(group.SecurityGroupId))
            {
                if (SecurityGroupId != group.SecurityGroupId) return false;
            }

            if (!TypeUtils.IsEqual(SecurityKeyServices, group.SecurityKeyServices)) return false;

            if (MaxNetworkMessageSize != group.MaxNetworkMessageSize) return false;
            if (!TypeUtils.IsEqual(TransportSettings?.ToDataType(), group.TransportSettings)) return false;
            if (!TypeUtils.IsEqual(MessageSettings?.ToDataType(), group.MessageSettings)) return false;

            return true;
        }

        internal DataSetReaderModel AddReader(DataSetReaderDataType configuration, NodeId[] roles, out StatusCode code)
        {
            if (m_readers.Any((w) => w.Name == configuration.Name))
            {
                code = StatusCodes.BadBrowseNameDuplicated;
                return null;
            }

            ISubscribedDataSet subscribed;

            if (configuration.SubscribedDataSet is StandaloneSubscribedDataSetRefDataType standalone)
            {
                subscribed = m_locator.FindSubscribedDataSet(standalone.DataSetName);
            }
            else
            {
                subscribed = null;
            }

            var model = new DataSetReaderModel(m_readerGroup, FullPath, CanUseSecurityGroups, configuration, subscribed, m_variableService, m_securityProvider, roles);
            AddDataSetReader(model);

            code = StatusCodes.Good;
            return model;
        }

        private void AddDataSetReader(DataSetReaderModel reader)
        {
            m_readers.Add(reader);
            CollectionChanged?.Invoke(this, new NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Add, reader));

            reader.ReaderGroup = m_readerGroup;
            reader.Status.IsParentEnabled = Status.ReducedState == ReducedPubSubState.Enabled;
        }

        internal DataSetReaderModel FindReader(string name)
        {
            return m_readers.FirstOrDefault((item) => item.Name == name);
        }

        public void Dispose()
        {
            m_synchronizationContext?.Dispose();

            Status.Dispose();

            foreach (var reader in m_readers)
            {
                reader.Dispose();
            }

            m_readers.Clear();

            DisposeReaderGroup();
        }
        #endregion

        #region Public Properties

        /// <summary>
        /// Definition for the ReaderGroupType Diagnostics.
        /// </summary>
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public PubSubDiagnosticsReaderGroupModel Diagnostics { get; set; }

        /// <summary>
        /// Definition for the ReaderGroupType MessageSettings.
        /// </summary>
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public ReaderGroupMessageModel MessageSettings { get; set; }

        /// <summary>
        /// Definition for the ReaderGroupType TransportSettings.
        /// </summary>
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public ReaderGroupTransportModel TransportSettings { get; set; }
        #endregion

        #region Event Callbacks

        /// <exclude />
        public virtual CallMethodEventHandler GetMethodDispatcher(RequestContext context, NodeId objectId, NodeId methodId)
        {
            return DispatchMethod;
        }

        /// <exclude />
        public virtual CallAsyncMethodEventHandler GetAsyncMethodDispatcher(RequestContext context, NodeId objectId, NodeId methodId)
        {
            return DispatchMethodAsync;
        }

        /// <exclude />
        public virtual StatusCode DispatchMethod(
            RequestContext context,
            MethodHandle methodHandle,
            IList<Variant> inputArguments,
            List<StatusCode> inputArgumentResults,
            List<Variant> outputArguments)
        {
            IReaderGroupMethods instance = this.ReaderGroupMethods ?? this as IReaderGroupMethods;

            if (instance == null)
            {
                return StatusCodes.BadUserAccessDenied;
            }

            if (methodHandle.MethodDeclarationId == MethodIds.ReaderGroupType_AddDataSetReader)
            {
                NodeId dataSetReaderNodeId;
                StatusCode result = instance.AddDataSetReader(context, this, inputArguments[0].GetValue<DataSetReaderDataType>(new DataSetReaderDataType()), out dataSetReaderNodeId);
                if (result.IsGood())
                {
                    outputArguments[0] = new Variant(dataSetReaderNodeId);
                }
                return result;
            }

            if (methodHandle.MethodDeclarationId == MethodIds.ReaderGroupType_RemoveDataSetReader)
            {
                var result = instance.RemoveDataSetReader(context, this, inputArguments[0].ToNodeId());
                result.IsGood();
                return result;
            }

            return StatusCodes.BadMethodInvalid;
        }

        /// <exclude />
        public IReaderGroupMethods ReaderGroupMethods { get; set; }

        /// <exclude />
        public IReaderGroupAsyncMethods ReaderGroupAsyncMethods { get; set; }

        /// <exclude />
        public struct AddDataSetReaderAsyncResult
        {
            public StatusCode StatusCode;
            public NodeId DataSetReaderNodeId;
        }

        /// <exclude />
        public virtual async Task<CallMethodResult> DispatchMethodAsync(
            RequestContext context,
            MethodHandle methodHandle,
            IList<Variant> inputArguments)
        {
            IReaderGroupAsyncMethods instance = this.ReaderGroupAsyncMethods ?? this as IReaderGroupAsyncMethods;
            StatusCodeCollection inputArgumentResults = new StatusCodeCollection();
            VariantCollection outputArguments = new VariantCollection();

            StatusCode result;

            if (instance == null)
            {
                result = StatusCodes.BadNotImplemented;
            }
            else if (methodHandle.MethodDeclarationId == MethodIds.ReaderGroupType_AddDataSetReader)
            {
                var r = await instance.AddDataSetReaderAsync(context, this, inputArguments[0].GetValue<DataSetReaderDataType>(new DataSetReaderDataType()), context.CancellationToken).ConfigureAwait(false);
                result = r.StatusCode;

                if (result.IsGood())
                {
                    outputArguments.Add(new Variant(r.DataSetReaderNodeId));
                }
            }
            else if (methodHandle.MethodDeclarationId == MethodIds.ReaderGroupType_RemoveDataSetReader)
            {
                result = await instance.RemoveDataSetReaderAsync(context, this, inputArguments[0].ToNodeId(), context.CancellationToken).ConfigureAwait(false);
            }
            else
            {
                result = StatusCodes.BadMethodInvalid;
            }

            return new CallMethodResult
            {
                StatusCode = result,
                InputArgumentResults = inputArgumentResults,
                OutputArguments = outputArguments
            };
        }
        #endregion
    }
    #endif
    #endregion



    #region ReaderGroupTransportType Class
    #if (!OPCUA_EXCLUDE_ReaderGroupTransportType)
    /// <summary>
    /// Stores an instance of the ReaderGroupTransportType ObjectType.
    /// </summary>
    [UaTypeDefinition(NodeId = ObjectTypes.ReaderGroupTransportType, NamespaceUri = Namespaces.OpcUa)]
    public class ReaderGroupTransportModel : BaseObjectModel
    {

        internal virtual ReaderGroupTransportDataType ToDataType()
        {
            return null;
        }

        #region Constructors

        /// <exclude />
        public ReaderGroupTransportModel() : this(null)
        {
        }

        /// <exclude />
        public ReaderGroupTransportModel(ReaderGroupTransportModel template, DummyArgument dummy = null) : base(template, null)
        {
        }
        #endregion

    }
    #endif
    #endregion
}
