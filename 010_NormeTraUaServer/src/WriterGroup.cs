/*
 * Models a PubSub writer group as an address-space object. It holds the group's configuration as
 * properties, owns the list of data set writers, and keeps one runtime writer group built from the
 * connection. The constructor and Update both apply configuration and then call CreateWriterGroup,
 * which disposes any previous runtime group, builds a new one and hands it to every writer. The
 * enabled state flows from Status.ReducedState to each writer's IsParentEnabled, and diagnostics
 * events from the runtime group are applied through a posting context. Add and remove writer calls
 * are routed, sync or async, to a pluggable handler interface.
 */
#region Using Directives

using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using NormeTra.UaBase;
#endregion

namespace NormeTra.UaServer
{
    #region WriterGroupModel Class
    /// <remarks />
    [UaAutoNodeVersion]
    [UaTypeDefinition(NodeId = 17725U, NamespaceUri = Namespaces.OpcUa)]
    public class WriterGroupModel :
        PubSubGroupModel,
        INotifyCollectionChanged,
        IEnumerable<DataSetWriterModel>,
        System.IDisposable,
        IMethodDispatcher
    {
        #region Constructors
        /// <summary>
        /// Runs in a fixed order: validate the inputs, copy the configuration values, build the
        /// settings models and diagnostics, attach the ReducedState handler, set the connection and
        /// enabled flag, then build the runtime group. The Connection handler is attached last, so
        /// the initial Connection assignment does not trigger a second rebuild.
        /// </summary>
        internal WriterGroupModel(IPubSubConnection connection, string parentPath, WriterGroupDataType configuration, MessageContext messageContext, IDataSetLocator locator, IPubSubSecurityGroupProvider securityProvider)
            : base(connection, parentPath, configuration, securityProvider)
        {
            if (messageContext == null)
            {
                throw new ArgumentNullException(nameof(messageContext));
            }

            if (parentPath == null)
            {
                throw new ArgumentNullException(nameof(parentPath));
            }

            if (locator == null)
            {
                throw new ArgumentNullException(nameof(locator));
            }

            // The diagnostics handler hands its counter writes to this poster through Post instead
            // of writing them inline in the event callback.
            m_synchronizationContext = SynchronizationContextPoster.Create();

            m_locator = locator;
            m_messageContext = messageContext;

            // set parameters from configuration
            HeaderLayoutUri = configuration.HeaderLayoutUri;
            KeepAliveTime = configuration.KeepAliveTime;
            // ToArray gives the model its own array, separate from the configuration's collection;
            // a null LocaleIds stays null.
            LocaleIds = configuration.LocaleIds?.ToArray();
            Priority = configuration.Priority;
            PublishingInterval = configuration.PublishingInterval;
            WriterGroupId = configuration.WriterGroupId;

            // Either factory returns null for an unrecognised or missing settings kind. Update
            // later refuses to switch between null and non-null settings, so the kind chosen here
            // is fixed for the group's lifetime.
            MessageSettings = CreateMessageSettings(configuration.MessageSettings);
            TransportSettings = CreateTransportSettings(configuration.TransportSettings);

            // set default values for diagnostics
            Diagnostics = new PubSubDiagnosticsWriterGroupModel();

            // apply default values to the secure counter if security is used
            if (CanUseSecurityGroups)
            {
                // The token ID variable is created only when security groups are usable.
                // WriterGroup_DiagnosticsUpdated checks it for null before writing, so groups
                // without security simply skip it.
                Diagnostics.LiveValues.SecurityTokenID = new BaseDataVariableModel<uint>();
            }

            // handle component enabling/disabling
            Status.PropertyChanged += (object s, System.ComponentModel.PropertyChangedEventArgs e) => {
                // Only a ReducedState change pushes the enabled flag down to the writers. Other
                // status property changes are ignored here.
                if (e.PropertyName == nameof(Status.ReducedState))
                {
                    PropagateState();
                }
            };

            // The PropertyChanged handler below is not yet attached, so this assignment does not
            // rebuild anything. CreateWriterGroup then uses this connection directly, so it must
            // be non-null at this point.
            Connection = connection;
            Status.SetEnabled(configuration.Enabled);

            // Builds the first runtime group. There are no writers yet, so PropagateWriterGroup
            // has nothing to update.
            CreateWriterGroup();

            // initialization complete
            Status.IsConfiguring = false;

            // After construction, assigning a non-null Connection rebuilds the runtime group and
            // assigning null disposes it. The IsConfiguring check suppresses this while the status
            // is still being configured.
            PropertyChanged += (object s, System.ComponentModel.PropertyChangedEventArgs e) => {
                if (e.PropertyName == nameof(Connection) &&
                    !Status.IsConfiguring)
                {
                    if (Connection != null)
                    {
                        CreateWriterGroup();
                    }
                    else
                    {
                        DisposeWriterGroup();
                    }
                }
            };
        }
        #endregion

        #region Private Methods
        /// <summary>
        /// Applies a new configuration in place and returns a status instead of throwing for most
        /// failures. Settings updates run first and can return early before any plain property is
        /// touched. If base.Update fails, the properties assigned before it keep their new values.
        /// The method ends by rebuilding the runtime group so it picks up the changes.
        /// </summary>
        internal StatusCode Update(WriterGroupDataType configuration)
        {
            if (configuration == null)
            {
                throw new ArgumentNullException(nameof(configuration));
            }

            if (Connection == null)
            {
                throw new InvalidOperationException("The Connection needs to be set before update.");
            }

            // A null name in the new configuration keeps the current name. Only a different
            // non-null name is rejected, and the comparison is ordinal and case-sensitive.
            if (configuration.Name != null && configuration.Name != Name)
            {
                throw new InvalidOperationException("The name of the WriterGroup cannot be changed.");
            }

            // Message settings can only be updated, never added or removed, through this method.
            // For example, a group created without message settings that receives UADP settings
            // here returns BadRequestNotAllowed. Whether switching from JSON to UADP is accepted
            // is left to the existing model's Update.
            if (MessageSettings != null)
            {
                if (configuration.MessageSettings != null)
                {
                    var code = MessageSettings.Update(configuration.MessageSettings);
                    if (code.IsBad())
                    {
                        return code;
                    }
                }
                else
                {
                    return StatusCodes.BadRequestNotAllowed;
                }
            }
            else
            {
                if (configuration.MessageSettings != null)
                {
                    return StatusCodes.BadRequestNotAllowed;
                }
            }

            // Transport settings follow the same rule: an existing model needs new settings to
            // update, and settings cannot appear where none existed before.
            if (TransportSettings != null)
            {
                if (configuration.TransportSettings != null)
                {
                    var code = TransportSettings.Update(configuration.TransportSettings);
                    if (code.IsBad())
                    {
                        return code;
                    }
                }
                else
                {
                    return StatusCodes.BadRequestNotAllowed;
                }
            }
            else
            {
                if (configuration.TransportSettings != null)
                {
                    return StatusCodes.BadRequestNotAllowed;
                }
            }

            // These assignments run only after both settings updates have succeeded.
            HeaderLayoutUri = configuration.HeaderLayoutUri;
            KeepAliveTime = configuration.KeepAliveTime;
            LocaleIds = configuration.LocaleIds?.ToArray();
            Priority = configuration.Priority;
            PublishingInterval = configuration.PublishingInterval;
            WriterGroupId = configuration.WriterGroupId;

            // Base fields are applied after this class's own properties. A bad code returned here
            // skips both the enable step and the rebuild.
            var baseCode = base.Update(configuration);

            if (baseCode.IsBad())
            {
                return baseCode;
            }

            // Applying Enabled can change ReducedState, which triggers PropagateState for the
            // current writers.
            Status.SetEnabled(configuration.Enabled);

            try
            {
                // CreateWriterGroup disposes the previous runtime group first, so an exception
                // thrown inside it can leave m_writerGroup null.
                CreateWriterGroup();
            }
            catch (System.Exception ex)
            {
                // The exception becomes a StatusCode, so callers of Update always receive a status
                // instead of an exception from the rebuild.
                return new StatusCode(ex);
            }

            return StatusCodes.Good;
        }

        /// <summary>
        /// Replaces the runtime writer group. It disposes the old group, copies the shared message
        /// context with this group's MaxNetworkMessageSize so the shared context is not changed,
        /// creates the new group through the connection, subscribes to its diagnostics, then stores
        /// it and pushes it to the writers and the status. m_writerGroup must be set before
        /// PropagateWriterGroup, which reads it.
        /// </summary>
        private void CreateWriterGroup()
        {
            DisposeWriterGroup();

            // writer group gets its own copy to be able to manipulate the max message size with security
            var messageContext = new MessageContext(m_messageContext) { 
                MaxMessageSize = (int)MaxNetworkMessageSize  
            };

            // The `as` casts pass null when a settings model returns null or another type from
            // ToDataType. The base WriterGroupTransportModel, for example, always returns null.
            var writerGroup = Connection.CreateWriterGroup(
                messageContext,
                this.SecurityMode,
                this.SecurityGroup,
                this.WriterGroupId,
                this.Name,
                this.PublishingInterval,
                this.KeepAliveTime,
                this.Priority,
                this.HeaderLayoutUri,
                this.GroupProperties,
                this.TransportSettings?.ToDataType() as WriterGroupTransportDataType,
                this.MessageSettings?.ToDataType() as WriterGroupMessageDataType);

            // DisposeWriterGroup removes this subscription before disposing the group, so a
            // replaced runtime group no longer updates this model's diagnostics.
            writerGroup.DiagnosticsUpdated += WriterGroup_DiagnosticsUpdated;

            m_writerGroup = writerGroup;

            PropagateWriterGroup();
            Status.PubSubElement = writerGroup;
        }

        /// <summary>
        /// Does nothing when no runtime group exists, so it is safe to call repeatedly and at the
        /// start of every rebuild.
        /// </summary>
        private void DisposeWriterGroup()
        {
            if (m_writerGroup != null)
            {
                m_writerGroup.DiagnosticsUpdated -= WriterGroup_DiagnosticsUpdated;

                m_writerGroup.Dispose();
                m_writerGroup = null;
                Status.PubSubElement = null;
            }
        }

        /// <summary>
        /// Copies the runtime group's raw counters into the diagnostics model and recomputes the
        /// totals inside a posted callback. A missing security token ID is written as 0. A missing
        /// time to the next token is written as positive infinity, so a value of 12.5 stays 12.5
        /// but null becomes infinity. Either live value is skipped when its variable was never
        /// created.
        /// </summary>
        private void WriterGroup_DiagnosticsUpdated(object sender, WriterGroupDiagnosticsEventArgs e)
        {
            m_synchronizationContext.Post((_) => 
            { 
                Diagnostics.Counters.FailedTransmissions.SetRawCounterValue(e.FailedTransmissionsCounter);
                Diagnostics.Counters.SentNetworkMessages.SetRawCounterValue(e.SentNetworkMessagesCounter);
                Diagnostics.Counters.EncryptionErrors.SetRawCounterValue(e.EncryptionErrorsCounter);
                Diagnostics.UpdateTotalCounters();

                if (Diagnostics.LiveValues.SecurityTokenID != null)
                {
                    Diagnostics.LiveValues.SecurityTokenID.Value = e.SecurityTokenId.GetValueOrDefault();
                }

                if (Diagnostics.LiveValues.TimeToNextTokenID != null)
                {
                    Diagnostics.LiveValues.TimeToNextTokenID.Value = e.TimeToNextTokenId.GetValueOrDefault(double.PositiveInfinity);
                }
            }, 
            null);
        }

        /// <summary>
        /// The version-2 datagram type is tested before the plain datagram type so that it reaches
        /// the constructor overload taking that type. Both datagram kinds produce a
        /// DatagramWriterGroupTransportModel. Null or any other type gives null, because `is` is
        /// false for null.
        /// </summary>
        private static WriterGroupTransportModel CreateTransportSettings(WriterGroupTransportDataType transportSettings)
        {
            if (transportSettings is DatagramWriterGroupTransport2DataType datagram2)
            {
                return new DatagramWriterGroupTransportModel(datagram2);
            }

            if (transportSettings is DatagramWriterGroupTransportDataType datagram)
            {
                return new DatagramWriterGroupTransportModel(datagram);
            }

            if (transportSettings is BrokerWriterGroupTransportDataType broker)
            {
                return new BrokerWriterGroupTransportModel(broker);
            }

            return null;
        }

        /// <summary>
        /// JSON and UADP settings each get their own model. Null or any other message type yields
        /// null.
        /// </summary>
        private static WriterGroupMessageModel CreateMessageSettings(WriterGroupMessageDataType messageSettings)
        {
            if (messageSettings is JsonWriterGroupMessageDataType json)
            {
                return new JsonWriterGroupMessageModel(json);
            }

            if (messageSettings is UadpWriterGroupMessageDataType uadp)
            {
                return new UadpWriterGroupMessageModel(uadp);
            }

            return null;
        }

        #region INotifyCollectionChanged Implementation
        /// <inheritdoc/>
        public event NotifyCollectionChangedEventHandler CollectionChanged;
        #endregion

        #region IEnumerable Implementation
        /// <inheritdoc/>
        public IEnumerator<DataSetWriterModel> GetEnumerator()
        {
            // Enumerates the live list, so adding or removing a writer during enumeration makes
            // the List enumerator throw InvalidOperationException.
            return m_writers.GetEnumerator();
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return m_writers.GetEnumerator();
        }
        #endregion

        /// <summary>
        /// Every writer receives the current runtime group. This is called only from
        /// CreateWriterGroup, after m_writerGroup has been set.
        /// </summary>
        private void PropagateWriterGroup()
        {
            foreach (var dataSetWriter in m_writers)
            {
                dataSetWriter.WriterGroup = m_writerGroup;
            }
        }

        /// <summary>
        /// Writers see their parent as enabled only when ReducedState is exactly Enabled. Any other
        /// reduced state marks the parent as not enabled.
        /// </summary>
        private void PropagateState()
        {
            var state = Status.ReducedState == ReducedPubSubState.Enabled;
            foreach (var dataSetWriter in m_writers)
            {
                dataSetWriter.Status.IsParentEnabled = state;
            }
        }
        #endregion

        #region Internal Methods
        /// <summary>
        /// Converts the model back to its data type. Writers are included only when the
        /// IncludeChildren flag is set, and Enabled is derived from the inverse of
        /// Status.IsDisabled. The LocaleIds array is placed into the result without being copied.
        /// </summary>
        internal virtual WriterGroupDataType ToDataType(PubSubDataTypeFlags flags)
        {
            return new WriterGroupDataType()
            {
                DataSetWriters = ((flags & PubSubDataTypeFlags.IncludeChildren) != 0) ? new DataSetWriterDataTypeCollection(m_writers?.Select(w => w.ToDataType(flags))) : null,
                Enabled = !Status.IsDisabled,
                KeepAliveTime = KeepAliveTime,
                GroupProperties = GroupProperties,
                HeaderLayoutUri = HeaderLayoutUri,
                LocaleIds = LocaleIds,
                MaxNetworkMessageSize = MaxNetworkMessageSize,
                MessageSettings = MessageSettings?.ToDataType(),
                Name = Name,
                Priority = Priority,
                PublishingInterval = PublishingInterval,

                SecurityGroupId = SecurityGroupId,
                SecurityKeyServices = SecurityKeyServices,
                SecurityMode = SecurityMode,
                TransportSettings = TransportSettings?.ToDataType(),
                WriterGroupId = WriterGroupId
            };
        }

        /// <summary>
        /// Writer names are unique within a group, compared case-sensitively. A duplicate name
        /// returns BadBrowseNameDuplicated and an unknown DataSetName returns BadNotFound; in both
        /// cases nothing is created. The new writer gets the current runtime group, which is null
        /// if the last rebuild failed.
        /// </summary>
        internal DataSetWriterModel AddWriter(DataSetWriterDataType configuration, NodeId[] roles, object state, out StatusCode code)
        {
            if (m_writers.Any(w => w.Name == configuration.Name))
            {
                code = StatusCodes.BadBrowseNameDuplicated;
                return null;
            }

            var dataSet = m_locator.FindPublishedDataSet(configuration.DataSetName);

            if (dataSet == null)
            {
                code = StatusCodes.BadNotFound;
                return null;
            }

            // The writer receives this group's full path and LocaleIds. AddDataSetWriter assigns
            // the runtime group again and sets the enabled flag.
            var writer = new DataSetWriterModel(m_writerGroup, this.FullPath, configuration, dataSet, LocaleIds, roles, state); 

            AddDataSetWriter(writer);

            code = StatusCodes.Good;
            return writer;
        }

        /// <summary>
        /// Removes the first writer with a matching name and returns the state object that was
        /// given to it in AddWriter. Returns false with a null state when no writer has that name.
        /// </summary>
        internal bool RemoveWriter(string name, out object state)
        {
            var writer = m_writers.FirstOrDefault(w => w.Name == name);
            if (writer != null)
            {
                RemoveWriter(writer, out state);
                return true;
            }

            state = null;
            return false;
        }

        /// <summary>
        /// The writer is added and announced through CollectionChanged first, and only then given
        /// the runtime group and the parent-enabled flag.
        /// </summary>
        private void AddDataSetWriter(DataSetWriterModel writer)
        {
            m_writers.Add(writer);
            CollectionChanged?.Invoke(this, new NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Add, writer));

            writer.WriterGroup = m_writerGroup;
            writer.Status.IsParentEnabled = Status.ReducedState == ReducedPubSubState.Enabled;
        }

        /// <summary>
        /// The writer is disposed and its StateObject is read even if it was not in the list. The
        /// Remove event is raised only when the list actually contained it.
        /// </summary>
        private void RemoveWriter(DataSetWriterModel writer, out object state)
        {
            if (m_writers.Remove(writer))
            {
                CollectionChanged?.Invoke(this, new NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Remove, writer));
            }

            writer.Dispose();

            state = writer.StateObject;
        }

        /// <summary>
        /// Compares security, sizing, timing, header layout and settings against a configuration.
        /// For SecurityGroupId and HeaderLayoutUri, null and empty count as equal, so null and ""
        /// match. Name, WriterGroupId, LocaleIds, Enabled and GroupProperties are not compared.
        /// Settings are compared by converting the models back to data types.
        /// </summary>
        internal bool IsMatch(WriterGroupDataType group)
        {
            if (SecurityMode == group.SecurityMode &&
                ((string.IsNullOrEmpty(SecurityGroupId) && string.IsNullOrEmpty(group.SecurityGroupId)) ||
                (SecurityGroupId == group.SecurityGroupId)) &&
                TypeUtils.IsEqual(SecurityKeyServices, group.SecurityKeyServices) &&
                MaxNetworkMessageSize == group.MaxNetworkMessageSize &&
                PublishingInterval == group.PublishingInterval &&
                KeepAliveTime == group.KeepAliveTime &&
                Priority == group.Priority &&
                ((string.IsNullOrEmpty(HeaderLayoutUri) && string.IsNullOrEmpty(group.HeaderLayoutUri)) ||
                (HeaderLayoutUri == group.HeaderLayoutUri)) &&
                TypeUtils.IsEqual(TransportSettings?.ToDataType(), group.TransportSettings) &&
                TypeUtils.IsEqual(MessageSettings?.ToDataType(), group.MessageSettings))
            {
                return true;
            }

            return false;
        }

        /// <summary>
        /// Returns null when no writer has the name. The comparison is ordinal, the same as in
        /// AddWriter.
        /// </summary>
        internal DataSetWriterModel FindWriter(string name)
        {
            return m_writers.FirstOrDefault(item => item.Name == name);
        }
        #endregion

        #region System.IDisposable Members
        /// <summary>
        /// Disposes the poster and status first, so pending diagnostics posts no longer arrive. It
        /// then disposes and clears the writers without raising CollectionChanged, and finally
        /// releases the runtime group.
        /// </summary>
        public void Dispose()
        {
            m_synchronizationContext?.Dispose();
            Status.Dispose();

            foreach (var dataSetWriter in m_writers)
            {
                dataSetWriter.Dispose();
            }
            m_writers.Clear();

            DisposeWriterGroup();

        }
        #endregion

        private readonly SynchronizationContextPoster m_synchronizationContext;
        private readonly IDataSetLocator m_locator;
        private readonly MessageContext m_messageContext;
        /// <summary>
        /// The runtime group built by CreateWriterGroup. It is null after DisposeWriterGroup or
        /// when a rebuild has thrown.
        /// </summary>
        private IWriterGroup m_writerGroup;
        /// <summary>
        /// Owned by this group: writers are disposed on removal and in Dispose.
        /// </summary>
        private readonly List<DataSetWriterModel> m_writers = new List<DataSetWriterModel>();

        #region Private Fields
        private string m_HeaderLayoutUri;
        private double m_KeepAliveTime;
        private string[] m_LocaleIds;
        private byte m_Priority;
        private double m_PublishingInterval;
        private ushort m_WriterGroupId;
        #endregion

        #region Public Properties
        /// <remarks />
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public PubSubDiagnosticsWriterGroupModel Diagnostics
        {
            get;
            set;
        }

        /// <remarks />
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public string HeaderLayoutUri
        {
            get
            {
                return m_HeaderLayoutUri;
            }

            set
            {
                SetField(ref m_HeaderLayoutUri, value, nameof(HeaderLayoutUri));
            }
        }

        /// <remarks />
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public double KeepAliveTime
        {
            get
            {
                return m_KeepAliveTime;
            }

            set
            {
                SetField(ref m_KeepAliveTime, value, nameof(KeepAliveTime));
            }
        }

        /// <remarks />
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public string[] LocaleIds
        {
            get
            {
                return m_LocaleIds;
            }

            set
            {
                SetField(ref m_LocaleIds, value, nameof(LocaleIds));
            }
        }

        /// <remarks />
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public WriterGroupMessageModel MessageSettings
        {
            get;
            set;
        }

        /// <remarks />
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public byte Priority
        {
            get
            {
                return m_Priority;
            }

            set
            {
                SetField(ref m_Priority, value, nameof(Priority));
            }
        }

        /// <remarks />
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public double PublishingInterval
        {
            get
            {
                return m_PublishingInterval;
            }

            set
            {
                SetField(ref m_PublishingInterval, value, nameof(PublishingInterval));
            }
        }

        /// <remarks />
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public WriterGroupTransportModel TransportSettings
        {
            get;
            set;
        }

        /// <remarks />
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public ushort WriterGroupId
        {
            get
            {
                return m_WriterGroupId;
            }

            set
            {
                SetField(ref m_WriterGroupId, value, nameof(WriterGroupId));
            }
        }
        #endregion

        #region IMethodDispatcher Members
        /// <summary>
        /// Returns the same dispatcher for every object and method ID. DispatchMethod itself
        /// decides which method was called.
        /// </summary>
        public virtual CallMethodEventHandler GetMethodDispatcher(
            RequestContext context,
            NodeId objectId,
            NodeId methodId)
        {
            return this.DispatchMethod;
        }

        public virtual CallAsyncMethodEventHandler GetAsyncMethodDispatcher(
            RequestContext context,
            NodeId objectId,
            NodeId methodId)
        {
            return this.DispatchMethodAsync;
        }

        /// <summary>
        /// Uses WriterGroupMethods if it is set, otherwise this instance when a subclass implements
        /// the interface. With neither, it returns BadUserAccessDenied, while the async path
        /// returns BadNotImplemented. A first input argument that is not a DataSetWriterDataType
        /// decodes to an empty one. The new writer's NodeId is written to outputArguments[0] only
        /// on success, and the caller must size both lists.
        /// </summary>
        public virtual StatusCode DispatchMethod(
            RequestContext context,
            MethodHandle methodHandle,
            IList<Variant> inputArguments,
            List<StatusCode> inputArgumentResults,
            List<Variant> outputArguments)
        {
            var methods = WriterGroupMethods ?? this as IWriterGroupMethods;

            if (methods == null)
            {
                return StatusCodes.BadUserAccessDenied;
            }

            // dispatch methods defined for the type.
            if (methodHandle.MethodDeclarationId == MethodIds.WriterGroupType_AddDataSetWriter)
            {
                StatusCode result = methods.AddDataSetWriter(
                    context,
                    this,
                    inputArguments[0].GetValue<DataSetWriterDataType>(new DataSetWriterDataType()),
                    out NodeId dataSetWriterNodeId);

                if (result.IsGood())
                {
                    outputArguments[0] = new Variant(dataSetWriterNodeId);
                }

                return result;
            }
            else if (methodHandle.MethodDeclarationId == MethodIds.WriterGroupType_RemoveDataSetWriter)
            {
                StatusCode result = methods.RemoveDataSetWriter(
                    context,
                    this,
                    inputArguments[0].ToNodeId());

                return result;
            }

            return StatusCodes.BadMethodInvalid;
        }

        /// <summary>
        /// Optional external handler for the synchronous methods. When set, it takes priority over
        /// an implementation on this class.
        /// </summary>
        public IWriterGroupMethods WriterGroupMethods { get; set; }

        public IWriterGroupAsyncMethods WriterGroupAsyncMethods { get; set; }

        /// <summary>
        /// Lets the async AddDataSetWriter return both its status and the new writer's NodeId,
        /// since async methods cannot use out parameters.
        /// </summary>
        public struct AddDataSetWriterAsyncResult
        {
            public StatusCode StatusCode;
            public NodeId DataSetWriterNodeId;
        }

        /// <summary>
        /// Uses the same routing as DispatchMethod but builds its own result lists. The input
        /// argument results are always returned empty, and the output holds the NodeId only after a
        /// successful add. The request's cancellation token is passed to the handler.
        /// </summary>
        public virtual async Task<CallMethodResult> DispatchMethodAsync(
            RequestContext context,
            MethodHandle methodHandle,
            IList<Variant> inputArguments)
        {
            var methods = WriterGroupAsyncMethods ?? this as IWriterGroupAsyncMethods;
            StatusCodeCollection inputArgumentResults = new StatusCodeCollection();
            VariantCollection outputArguments = new VariantCollection();
            StatusCode result;

            if (methods == null)
            {
                result = StatusCodes.BadNotImplemented;
            }

            // dispatch methods defined for the type.
            else if (methodHandle.MethodDeclarationId == MethodIds.WriterGroupType_AddDataSetWriter)
            {
                var resultArgs = await methods.AddDataSetWriterAsync(
                    context,
                    this,
                    inputArguments[0].GetValue<DataSetWriterDataType>(new DataSetWriterDataType()),
                    context.CancellationToken).ConfigureAwait(false);

                result = resultArgs.StatusCode;

                if (result.IsGood())
                {
                    outputArguments.Add(new Variant(resultArgs.DataSetWriterNodeId));
                }
            }
            else if (methodHandle.MethodDeclarationId == MethodIds.WriterGroupType_RemoveDataSetWriter)
            {
                result = await methods.RemoveDataSetWriterAsync(
                    context,
                    this,
                    inputArguments[0].ToNodeId(),
                    context.CancellationToken).ConfigureAwait(false);
            }
            else
            {
                result = StatusCodes.BadMethodInvalid;
            }

            return new CallMethodResult()
            {
                StatusCode = result,
                InputArgumentResults = inputArgumentResults,
                OutputArguments = outputArguments,
            };
        }
        #endregion

        #region Constructors
        /// <summary>
        /// The default constructor.
        /// </summary>
        public WriterGroupModel()
            : this(template: null, dummy: null)
        {
        }

        /// <param name="template">The template used to create a copy. Can be null.</param>
        /// <param name="dummy">This parameter is not used.</param>
        public WriterGroupModel(
            WriterGroupModel template,
            DummyArgument dummy = null)
            : base(template, dummy)
        {
            // The copy takes over the template's configuration values only when the template is
            // non-null. It gets no data set writers, runtime group, locator or message context.
            // Diagnostics and settings are copied through their copy constructors, and only when
            // present.
            if (template != null)
            {
                if (template.Diagnostics != null)
                {
                    Diagnostics = new PubSubDiagnosticsWriterGroupModel(template.Diagnostics);
                }
                // string.Clone returns the same instance, so the string is shared. Array Clone, by
                // contrast, gives the copy its own LocaleIds array.
                HeaderLayoutUri = (template.HeaderLayoutUri == null) ? null : (string)template.HeaderLayoutUri.Clone();
                KeepAliveTime = template.KeepAliveTime;
                LocaleIds = (template.LocaleIds == null) ? null : (string[])template.LocaleIds.Clone();
                if (template.MessageSettings != null)
                {
                    MessageSettings = new WriterGroupMessageModel(template.MessageSettings);
                }
                Priority = template.Priority;
                PublishingInterval = template.PublishingInterval;
                if (template.TransportSettings != null)
                {
                    TransportSettings = new WriterGroupTransportModel(template.TransportSettings);
                }
                WriterGroupId = template.WriterGroupId;
            }
        }
        #endregion
    }
    #endregion

    #region WriterGroupTransportModel Class
    /// <remarks />
    [UaTypeDefinition(NodeId = 17997U, NamespaceUri = Namespaces.OpcUa)]
    public class WriterGroupTransportModel
        : BaseObjectModel
    {
        #region Internal Methods
        /// <summary>
        /// The base transport model has no data type. CreateWriterGroup then passes null settings
        /// and IsMatch compares null.
        /// </summary>
        internal virtual WriterGroupTransportDataType ToDataType()
        {
            return null;
        }

        /// <summary>
        /// Accepts every update with Good and changes nothing, so Update never fails on transport
        /// settings for this base type.
        /// </summary>
        internal virtual StatusCode Update(WriterGroupTransportDataType transportSettings)
        {
            return StatusCodes.Good;
        }
        #endregion

        #region Constructors
        /// <summary>
        /// The default constructor.
        /// </summary>
        public WriterGroupTransportModel()
            : this(template: null, dummy: null)
        {
        }

        /// <param name="template">The template used to create a copy. Can be null.</param>
        /// <param name="dummy">This parameter is not used.</param>
        public WriterGroupTransportModel(
            WriterGroupTransportModel template,
            DummyArgument dummy = null)
            : base(template, dummy)
        {
        }
        #endregion
    }
    #endregion
}
