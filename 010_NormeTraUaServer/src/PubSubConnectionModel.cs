/*
 * Represents one OPC UA PubSub connection node, holding its configuration and the writer and
 * reader groups created under it. From that configuration it builds a live connection object
 * through the injected connection provider, and rebuilds it each time Update succeeds. Every
 * rebuild passes the new connection to all groups, and every change of the status's reduced state
 * recomputes each group's IsParentEnabled flag. Diagnostics events from the live connection are
 * posted through a synchronization-context poster before they touch the diagnostics model.
 * Incoming AddReaderGroup, AddWriterGroup and RemoveGroup method calls are routed to a separately
 * supplied methods object, or to this instance if it implements the interface.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using NormeTra.UaBase;

namespace NormeTra.UaServer
{
    #region PubSubConnectionModel Class
    /// <summary>
    /// Connection.
    /// </summary>
    [UaAutoNodeVersion]
    [UaTypeDefinition(NodeId = (uint)NormeTra.UaBase.ObjectTypes.PubSubConnectionType, NamespaceUri = "http://opcfoundation.org/UA/")]
    public class PubSubConnectionModel : BaseObjectModel, INotifyCollectionChanged, IEnumerable<PubSubGroupModel>, IDisposable, IMethodDispatcher
    {
        #region Private Fields        
        /// <summary>
        /// Connection_DiagnosticsUpdated posts its work through this poster instead of changing the
        /// diagnostics model on the thread that raised the event. Dispose disposes it before
        /// anything else.
        /// </summary>
        private readonly SynchronizationContextPoster m_synchronizationContext;

        /// <summary>
        /// CreateConnection asks this provider for a fresh live connection each time the
        /// configuration is applied.
        /// </summary>
        private readonly IPubSubConnectionProvider m_connectionProvider;
        /// <summary>
        /// The locator, variable service and security provider are not used by the connection
        /// itself; they are handed to each group that AddWriterGroup or AddReaderGroup builds.
        /// </summary>
        private readonly IDataSetLocator m_locator;
        private readonly IPubSubVariableService m_variableService;
        private readonly IPubSubSecurityGroupProvider m_securityProvider;
        /// <summary>
        /// Passed as-is to the connection provider in CreateConnection.
        /// </summary>
        private readonly IKeyCredentialProvider m_credentialProvider;
        private readonly MessageContext m_messageContext;
        /// <summary>
        /// The current live connection. It is null before CreateConnection runs, after
        /// DisposeConnection, and after a rebuild whose provider call threw. PropagateConnection
        /// copies it into every group.
        /// </summary>
        private IPubSubConnection m_connection;
        
        /// <summary>
        /// Group names are unique within each list, because the Add methods reject duplicates. A
        /// reader group and a writer group may still share a name, since each lookup searches only
        /// its own list.
        /// </summary>
        private readonly List<WriterGroupModel> m_writerGroups = new List<WriterGroupModel>();
        private readonly List<ReaderGroupModel> m_readerGroups = new List<ReaderGroupModel>();
        #endregion

        #region Constructors
        /// <summary>
        /// Order matters here. Status is created and its PropertyChanged handler is attached before
        /// SetEnabled, and the live connection is built before IsConfiguring is cleared. An
        /// exception from the connection provider escapes the constructor.
        /// </summary>
        internal PubSubConnectionModel(
            PubSubConnectionDataType configuration,
            MessageContext messageContext,
            IPubSubConnectionProvider connectionProvider,
            IDataSetLocator locator,
            IPubSubVariableService variableService,
            IPubSubSecurityGroupProvider securityProvider,
            IKeyCredentialProvider credentialProvider)
        {
            #region Required Checks
            if (configuration == null)
            {
                throw new ArgumentNullException(nameof(configuration));
            }
            if (messageContext == null)
            {
                throw new ArgumentNullException(nameof(messageContext));
            }
            if (connectionProvider == null)
            {
                throw new ArgumentNullException(nameof(connectionProvider));
            }
            if (locator == null)
            {
                throw new ArgumentNullException(nameof(locator));
            }
            if (variableService == null)
            {
                throw new ArgumentNullException(nameof(variableService));
            }
            if (securityProvider == null)
            {
                throw new ArgumentNullException(nameof(securityProvider));
            }
            #endregion

            m_synchronizationContext = SynchronizationContextPoster.Create();
            m_messageContext = messageContext;

            m_connectionProvider = connectionProvider;
            m_locator = locator;
            m_variableService = variableService;
            m_securityProvider = securityProvider;
            m_credentialProvider = credentialProvider;
            Name = configuration.Name;
            Address = NetworkAddressModel.Create(configuration.Address);

            // ToArray makes a new array, so later changes to the configuration's collection do not
            // alter this model's property.
            ConnectionProperties = configuration.ConnectionProperties?.ToArray();
            PublisherId = configuration.PublisherId;
            // The profile URI is kept in a selection-list model; CreateConnection and IsMatch read
            // only its Value.
            TransportProfileUri = new SelectionListModel<string> { Value = configuration.TransportProfileUri };
            // The concrete model type is chosen from the runtime type of the settings, or
            // defaulted from the profile URI; see CreateTransportSettings.
            TransportSettings = CreateTransportSettings(configuration.TransportSettings, configuration.TransportProfileUri);
            Diagnostics = new PubSubDiagnosticsConnectionModel();
            // The status starts with its parent marked enabled, so only this connection's own
            // state feeds its ReducedState.
            Status = new PubSubStatusModel {
                IsParentEnabled = true
            };
            // PropagateState runs only when ReducedState actually changes. Groups added later are
            // seeded separately in the Add methods.
            Status.PropertyChanged += (s, e) => {
                if (e.PropertyName == nameof(PubSubStatusModel.ReducedState)) {
                    PropagateState();
                }
            };
            // This comes after the handler is attached, so any state change it causes also reaches
            // the groups.
            Status.SetEnabled(configuration.Enabled);

            // No groups exist yet, so the PropagateConnection call inside this reaches nothing. It
            // only sets m_connection and Status.PubSubElement.
            CreateConnection();

            Status.IsConfiguring = false;
        }

        /// <summary>
        /// Sets the flag only, with no nesting count: two calls here followed by one
        /// LeaveConfiguringState leave IsConfiguring false.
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
        /// Applies a new configuration in order: name check, address, transport settings, the plain
        /// fields, then a connection rebuild. Each step takes effect as it runs. For example, a
        /// BadRequestNotAllowed from the transport-settings step returns after Address.Update has
        /// already been applied.
        /// </summary>
        internal StatusCode Update(PubSubConnectionDataType configuration)
        {
            #region Required Checks
            if (configuration == null) {
                throw new ArgumentNullException(nameof(configuration));
            }
            // A null Name in the incoming configuration is accepted and keeps the current name;
            // only a different non-null name throws.
            if (configuration.Name != null && configuration.Name != Name) {
                throw new InvalidOperationException("The name of a Connection cannot be changed.");
            }
            #endregion

            StatusCode code;
            // Presence must match. If both old and new addresses exist, the address is updated in
            // place. If exactly one of them is null, the result is BadRequestNotAllowed. If both
            // are null, nothing happens.
            if (Address != null)
            {
                if (configuration.Address != null)
                {
                    code = Address.Update(configuration.Address);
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
            else if (configuration.Address != null)
            {
                return StatusCodes.BadRequestNotAllowed;
            }

            // The same presence rule applies to transport settings. A connection whose profile URI
            // gave null settings at construction therefore rejects any later non-null settings.
            if (TransportSettings != null)
            {
                if (configuration.TransportSettings != null)
                {
                    code = TransportSettings.Update(configuration.TransportSettings);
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
            else if (configuration.TransportSettings != null)
            {
                return StatusCodes.BadRequestNotAllowed;
            }

            // These fields are replaced without presence checks; a null ConnectionProperties
            // simply clears the property.
            ConnectionProperties = configuration.ConnectionProperties?.ToArray();
            // PublisherId stores the configuration's value as an object, and CreateConnection
            // casts it back to Variant.
            PublisherId = configuration.PublisherId;
            TransportProfileUri.Value = configuration.TransportProfileUri;
            // This may change ReducedState, which pushes the new enabled flag to all groups
            // through the Status handler.
            Status.SetEnabled(configuration.Enabled);

            // CreateConnection disposes the old connection first. If the provider then throws,
            // m_connection is already null.
            try
            {
                CreateConnection();
            }
            catch (InvalidOperationException)
            {
                // InvalidOperationException reaches the caller unchanged; every other exception is
                // turned into a status code below.
                throw;
            }
            catch (Exception e)
            {
                // The rebuild failed after the old connection was disposed. This hands the current
                // m_connection, null at that point, to every group so none keeps the disposed one.
                PropagateConnection();
                return new StatusCode(e);
            }

            return StatusCodes.Good;
        }

        /// <summary>
        /// Rebuilds the live connection from the current property values. Optional parts are passed
        /// as null when absent. Children are updated before Status.PubSubElement is set, following
        /// the order marked on the two last lines.
        /// </summary>
        private void CreateConnection()
        {
            DisposeConnection();

            // The cast unboxes PublisherId, so PublisherId must hold a Variant when this runs.
            var connection = m_connectionProvider.CreateConnection(
                (Variant)PublisherId,
                TransportProfileUri?.Value,
                Address?.ToDataType(),
                ConnectionProperties,
                TransportSettings?.ToDataType(),
                m_credentialProvider);

            // Subscribed here and unsubscribed in DisposeConnection, so the handler is attached
            // only while this object is the current connection.
            connection.DiagnosticsUpdated += Connection_DiagnosticsUpdated;
            m_connection = connection;

            PropagateConnection(); // new connection changes children
            Status.PubSubElement = connection; // realize new state
        }

        /// <summary>
        /// Does nothing when no connection exists, so both CreateConnection and Dispose can call
        /// it. It unhooks the diagnostics handler before disposing the connection and clears
        /// Status.PubSubElement. It does not tell the groups; the caller's PropagateConnection does
        /// that.
        /// </summary>
        private void DisposeConnection()
        {
            if (m_connection != null)
            {
                m_connection.DiagnosticsUpdated -= Connection_DiagnosticsUpdated;
                m_connection.Dispose();
                m_connection = null;
                Status.PubSubElement = null;
            }
        }

        /// <summary>
        /// The event may come from the connection's own thread, so the update is posted.
        /// ResolvedAddress is written only when that live-value node exists, while the total
        /// counters are refreshed on every event.
        /// </summary>
        private void Connection_DiagnosticsUpdated(object sender, PubSubConnectionDiagnosticsEventArgs e)
        {
            m_synchronizationContext.Post(_ => {
                if (Diagnostics.LiveValues.ResolvedAddress != null)
                {
                    Diagnostics.LiveValues.ResolvedAddress.Value = e.ResolvedAddress;
                }

                // update counter
                Diagnostics.UpdateTotalCounters();
            }, null);
        }

        /// <summary>
        /// Builds the configuration form of this node. Group collections are filled only when
        /// IncludeChildren is set and are null otherwise. Enabled is the negation of
        /// Status.IsDisabled, and PublisherId is wrapped back into a Variant.
        /// </summary>
        internal virtual PubSubConnectionDataType ToDataType(PubSubDataTypeFlags flags)
        {
            ReaderGroupDataTypeCollection readerGroups;
            WriterGroupDataTypeCollection writerGroups;

            if ((flags & PubSubDataTypeFlags.IncludeChildren) != 0)
            {
                readerGroups = new ReaderGroupDataTypeCollection(ReaderGroups.Select(g => g.ToDataType(flags)));
                writerGroups = new WriterGroupDataTypeCollection(WriterGroups.Select(g => g.ToDataType(flags)));
            }
            else
            {
                readerGroups = null;
                writerGroups = null;
            }

            return new PubSubConnectionDataType() {
                Address = Address?.ToDataType(),
                ConnectionProperties = (KeyValuePairCollection)ConnectionProperties,
                Enabled = !Status.IsDisabled,
                Name = Name,
                PublisherId = new Variant(PublisherId),
                ReaderGroups = readerGroups,
                TransportProfileUri = TransportProfileUri?.Value,
                TransportSettings = TransportSettings?.ToDataType(),
                WriterGroups = writerGroups
            };
        }

        /// <summary>
        /// Picks the transport model from the runtime type of the settings. The
        /// DatagramConnectionTransport2DataType case is tested first because in the OPC UA type
        /// model it derives from DatagramConnectionTransportDataType, which would otherwise catch
        /// it.
        /// </summary>
        private static ConnectionTransportModel CreateTransportSettings(
            ConnectionTransportDataType transportSettings,
            string transportProfileUri)
        {
            switch(transportSettings)
            {
                case DatagramConnectionTransport2DataType w3ctransport: 
                    {
                        return new DatagramConnectionTransportModel(w3ctransport);
                    }
                case DatagramConnectionTransportDataType v103transport: 
                    {
                        return new DatagramConnectionTransportModel(v103transport);
                    }
                case BrokerConnectionTransportDataType brokerTransport: 
                    {
                        return new BrokerConnectionTransportModel(brokerTransport);
                    }
            }

            // Fallback for when no settings or an unrecognised settings type is given. Only the
            // UDP UADP transport profile gets default datagram settings. Any other URI leaves
            // TransportSettings null, and after that Update rejects any non-null settings.
            switch (transportProfileUri)
            {
                case "http://opcfoundation.org/UA-Profile/Transport/pubsub-udp-uadp":
                    {
                        return new DatagramConnectionTransportModel();
                    }
            }

            return null;
        }

        /// <summary>
        /// Returns null with BadBrowseNameDuplicated if a writer group of that name exists, or with
        /// the exception's code if the group constructor throws a StatusException. Other exceptions
        /// escape. On success the group is added, and CollectionChanged is raised before Connection
        /// and IsParentEnabled are set.
        /// </summary>
        internal WriterGroupModel AddWriterGroup(WriterGroupDataType configuration, out StatusCode code)
        {
            if (FindWriterGroup(configuration.Name) != null)
            {
                code = StatusCodes.BadBrowseNameDuplicated;
                return null;
            }
            WriterGroupModel group;
            try
            {
                // The group receives the current live connection, which may be null after a failed
                // rebuild, along with this connection's name.
                group = new WriterGroupModel(m_connection, Name, configuration, m_messageContext, m_locator, m_securityProvider);
            }
            catch (StatusException e)
            {
                code = e.StatusCode;
                return null;
            }
            AddWriterGroup(group);
            group.Connection = m_connection;
            // PropagateState runs only on later state changes, so a new group has to be seeded
            // here. For example, while the connection is disabled, the new group starts with
            // IsParentEnabled false.
            group.Status.IsParentEnabled = Status.ReducedState == ReducedPubSubState.Enabled;
            code = StatusCodes.Good;
            return group;
        }

        /// <summary>
        /// Raises an Add notification for the single new item.
        /// </summary>
        private void AddWriterGroup(WriterGroupModel writerGroupModel)
        {
            m_writerGroups.Add(writerGroupModel);
            CollectionChanged?.Invoke(this, new NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Add, writerGroupModel));
        }

        /// <summary>
        /// Same flow as AddWriterGroup, except that reader groups also receive the variable
        /// service.
        /// </summary>
        internal ReaderGroupModel AddReaderGroup(ReaderGroupDataType configuration, out StatusCode code)
        {
            if (FindReaderGroup(configuration.Name) != null)
            {
                code = StatusCodes.BadBrowseNameDuplicated;
                return null;
            }
            ReaderGroupModel group;
            try
            {
                group = new ReaderGroupModel(m_connection, Name, configuration, m_messageContext, m_locator, m_variableService, m_securityProvider);
            }
            catch(StatusException e)
            {
                code = e.StatusCode;
                return null;
            }
            AddReaderGroup(group);
            group.Connection = m_connection;
            group.Status.IsParentEnabled = Status.ReducedState == ReducedPubSubState.Enabled;
            code = StatusCodes.Good;
            return group;
        }

        private void AddReaderGroup(ReaderGroupModel readerGroupModel)
        {
            m_readerGroups.Add(readerGroupModel);
            CollectionChanged?.Invoke(this, new NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Add, readerGroupModel));
        }

        /// <summary>
        /// The Remove notification is raised only if the group was in the list, but the group is
        /// disposed either way.
        /// </summary>
        private void RemoveReaderGroup(ReaderGroupModel readerGroupModel)
        {
            if (m_readerGroups.Remove(readerGroupModel))
            {
                CollectionChanged?.Invoke(this, new NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Remove, readerGroupModel));
            }
            readerGroupModel.Dispose();
        }

        private void RemoveWriterGroup(WriterGroupModel writerGroupModel)
        {
            if (m_writerGroups.Remove(writerGroupModel))
            {
                CollectionChanged?.Invoke(this, new NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Remove, writerGroupModel));
            }
            writerGroupModel.Dispose();
        }

        /// <summary>
        /// Yields reader groups first, then writer groups, lazily over the live lists. Adding or
        /// removing a group during enumeration makes List's enumerator throw
        /// InvalidOperationException.
        /// </summary>
        public IEnumerator<PubSubGroupModel> GetEnumerator()
        {
            return m_readerGroups.Concat<PubSubGroupModel>(m_writerGroups).GetEnumerator();
        }

        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator()
        {
            return GetEnumerator();
        }

        /// <summary>
        /// Also runs with a null m_connection after a failed rebuild in Update.
        /// </summary>
        private void PropagateConnection()
        {
            foreach (var writerGroup in m_writerGroups)
            {
                writerGroup.Connection = m_connection;
            }
            foreach (var readerGroup in m_readerGroups)
            {
                readerGroup.Connection = m_connection;
            }
        }

        private void PropagateState()
        {
            // Only the Enabled reduced state counts as enabled for the children; any other
            // ReducedState value gives false.
            bool parentEnabled = Status.ReducedState == ReducedPubSubState.Enabled;
            foreach (var writerGroup in m_writerGroups)
            {
                writerGroup.Status.IsParentEnabled = parentEnabled;
            }
            foreach (var readerGroup in m_readerGroups)
            {
                readerGroup.Status.IsParentEnabled = parentEnabled;
            }
        }

        internal WriterGroupModel FindWriterGroup(string name)
        {
            // Compares names with string equality, which is ordinal and case-sensitive, and
            // returns the first match or null.
            return m_writerGroups.FirstOrDefault(r => r.Name == name);
        }

        internal ReaderGroupModel FindReaderGroup(string name)
        {
            return m_readerGroups.FirstOrDefault(r => r.Name == name);
        }

        /// <summary>
        /// Removes at most one group: the first one with that name. It returns false when there is
        /// none.
        /// </summary>
        internal bool RemoveWriterGroup(string name)
        {
            var group = FindWriterGroup(name);
            if (group != null)
            {
                RemoveWriterGroup(group);
                return true;
            }
            return false;
        }

        internal bool RemoveReaderGroup(string name)
        {
            var group = FindReaderGroup(name);
            if (group != null)
            {
                RemoveReaderGroup(group);
                return true;
            }
            return false;
        }

        /// <summary>
        /// Matches on profile URI, then address, then transport settings, each compared in
        /// data-type form. Name, PublisherId, properties and Enabled are not compared, so two
        /// connections that differ only in name match.
        /// </summary>
        internal bool IsMatch(PubSubConnectionDataType con)
        {
            if (TransportProfileUri?.Value == con.TransportProfileUri) {
                if (TypeUtils.IsEqual(Address?.ToDataType(), con.Address)) {
                    return TypeUtils.IsEqual(TransportSettings?.ToDataType(), con.TransportSettings);
                }
            }
            return false;
        }

        internal ReaderGroupModel MatchReaderGroup(ReaderGroupDataType group)
        {
            // Returns the first reader group that matches, in insertion order, or null if none
            // does.
            return m_readerGroups.FirstOrDefault(g => g.IsMatch(group));
        }

        /// <summary>
        /// Matches to first appropriate group. Since the user can duplicate groups
        /// with same config, those are indistinguishable. The first match is always chosen
        /// in such a case.
        /// </summary>
        internal WriterGroupModel MatchWriterGroup(WriterGroupDataType group)
        {
            return m_writerGroups.FirstOrDefault(g => g.IsMatch(group));
        }
        #endregion

        #region Public Methods
        /// <summary>
        /// Frees any unmanaged resources.
        /// </summary>
        public void Dispose()
        {
            m_synchronizationContext?.Dispose();
            Status.Dispose();
            foreach(var writerGroup in m_writerGroups)
            {
                writerGroup.Dispose();
            }
            m_writerGroups.Clear();
            foreach (var readerGroup in m_readerGroups)
            {
                readerGroup.Dispose();
            }
            m_readerGroups.Clear();
            DisposeConnection();
        }
        #endregion

        #region Constructors
        /// <summary>
        /// Initializes an instance with the default values.
        /// </summary>
        public PubSubConnectionModel()
        :
            this(default, null)
        {}

        /// <summary>
        /// Initializes the node from a template.
        /// </summary>
        /// <param name="template">The template.</param>
        /// <param name="dummy">Dummy variable to resolve constructor clashes.</param>
        public PubSubConnectionModel(PubSubConnectionModel template, DummyArgument dummy = null) : base(template, null)
        {
            // A template-less instance, which the parameterless constructor produces, gets only
            // empty Address, Status and TransportProfileUri models. It has no services, no live
            // connection and a null Name.
            if (template == null)
            {
                Address = new NetworkAddressModel();
                Status = new PubSubStatusModel();
                TransportProfileUri = new SelectionListModel<string>();
                return;
            }

            // Copies configuration-like members only. Name stays null because it has no setter,
            // and groups, services, the live connection and the method handlers are not carried
            // over.
            Address = new NetworkAddressModel(template.Address);
            // Array.Clone copies the array itself shallowly, so both models refer to the same
            // elements.
            ConnectionProperties = template.ConnectionProperties == null ? null :
                template.ConnectionProperties.Clone() as NormeTra.UaBase.KeyValuePair[];
            
            if (template.Diagnostics != null)
            {
                Diagnostics = new PubSubDiagnosticsConnectionModel(template.Diagnostics);
            }

            PublisherId = template.PublisherId;
            Status = new PubSubStatusModel(template.Status);
            TransportProfileUri = new SelectionListModel<string>(template.TransportProfileUri);

            if (template.TransportSettings != null)
            {
                // The copy is always the base ConnectionTransportModel, whatever derived type the
                // template held.
                TransportSettings = new ConnectionTransportModel(template.TransportSettings);
            }
        }
        #endregion

        #region Public Properties
        /// <summary>
        /// Gets the writer groups.
        /// </summary>
        public IEnumerable<WriterGroupModel> WriterGroups => m_writerGroups;

        /// <summary>
        /// Gets the reader groups.
        /// </summary>
        public IEnumerable<ReaderGroupModel> ReaderGroups => m_readerGroups;

        /// <summary>
        /// Gets or sets the node identifier.
        /// </summary>
        [UaInstanceDeclaration(AttributeId = 1u, IsAttribute = true)]
        public NodeId NodeId { get; set; }

        /// <summary>
        /// Gets the name of the connection.
        /// </summary>
        public string Name { get; }
        #endregion

        #region Public Fields
        /// <summary/>
        [UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
        public NetworkAddressModel Address { get; set; }
        
        /// <summary/>
        [UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
        public NormeTra.UaBase.KeyValuePair[] ConnectionProperties
        {
            get
            {
                return m_ConnectionProperties;
            }

            set
            {
                SetField(ref m_ConnectionProperties, value, nameof(ConnectionProperties));
            }
        }
        private NormeTra.UaBase.KeyValuePair[] m_ConnectionProperties;
        
        /// <summary/>
        [UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
        public PubSubDiagnosticsConnectionModel Diagnostics { get; set; }
        
        /// <summary/>
        [UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
        public object PublisherId
        {
            get
            {
                return m_PublisherId;
            }

            set
            {
                SetField(ref m_PublisherId, value, nameof(PublisherId));
            }
        }
        private object m_PublisherId;
        
        /// <summary/>
        [UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
        public PubSubStatusModel Status { get; set; }
        
        /// <summary/>
        [UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
        public SelectionListModel<string> TransportProfileUri { get; set; }
        
        /// <summary/>
        [UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
        public ConnectionTransportModel TransportSettings { get; set; }
        /// <summary />
        public event NotifyCollectionChangedEventHandler CollectionChanged;
        #endregion

        #region Method Calls
        /// <summary>
        /// Returns an event handler that dispatches to one of the instance properties.
        /// </summary>
        /// <param name="context">The context.</param>
        /// <param name="objectId">The object identifier.</param>
        /// <param name="methodId">The method identifier.</param>
        /// <returns>The event handler to use when making a synchronous method call.</returns>
        public virtual CallMethodEventHandler GetMethodDispatcher(RequestContext context, NodeId objectId, NodeId methodId)
        {
            // Returns DispatchMethod for every object and method id; the choice among methods
            // happens inside DispatchMethod.
            return DispatchMethod;
        }

        /// <summary>
        /// Returns an event handler that dispatches to one of the instance properties.
        /// </summary>
        /// <param name="context">The context.</param>
        /// <param name="objectId">The object identifier.</param>
        /// <param name="methodId">The method identifier.</param>
        /// <returns>The event handler to use when making a asynchronous method call.</returns>
        public virtual CallAsyncMethodEventHandler GetAsyncMethodDispatcher(RequestContext context, NodeId objectId, NodeId methodId)
        {
            return DispatchMethodAsync;
        }

        /// <summary>
        /// Handles a synchronous call to an instance method.
        /// </summary>
        /// <param name="context">The context.</param>
        /// <param name="methodHandle">The method to call.</param>
        /// <param name="inputArguments">The input arguments.</param>
        /// <param name="inputArgumentResults">The results for the input arguments.</param>
        /// <param name="outputArguments">The output arguments.</param>
        /// <returns>Any error.</returns>
        public virtual StatusCode DispatchMethod(
            RequestContext context,
            MethodHandle methodHandle,
            IList<Variant> inputArguments,
            List<StatusCode> inputArgumentResults,
            List<Variant> outputArguments)
        {
            // The PubSubConnectionMethods property takes precedence, with this instance used only
            // if it implements the interface. With neither, the sync path returns
            // BadUserAccessDenied, while the async path returns BadNotImplemented.
            IPubSubConnectionMethods methods = PubSubConnectionMethods;

            if (methods == null)
            {
                methods = this as IPubSubConnectionMethods;
            }

            if (methods == null)
            {
                return StatusCodes.BadUserAccessDenied;
            }
            // Dispatch goes by the type's method declaration id, so the method node of any
            // connection instance routes here. The argument is read with an empty
            // ReaderGroupDataType given as the default.
            if (methodHandle.MethodDeclarationId == MethodIds.PubSubConnectionType_AddReaderGroup)
            {
                StatusCode err = methods.AddReaderGroup(
                    context,
                    this,
                    inputArguments[0].GetValue<ReaderGroupDataType>(new ReaderGroupDataType()),
                    out NodeId groupId);

                if (err.IsGood())
                {
                    // This assigns by index, so the caller must pass an outputArguments list that
                    // already has a slot 0. Nothing is written on failure.
                    outputArguments[0] = new Variant(groupId);
                }

                return err;
            }
            if (methodHandle.MethodDeclarationId == MethodIds.PubSubConnectionType_AddWriterGroup)
            {
                StatusCode err = methods.AddWriterGroup(
                    context,
                    this,
                    inputArguments[0].GetValue<WriterGroupDataType>(new WriterGroupDataType()),
                    out NodeId groupId);

                if (err.IsGood())
                {
                    outputArguments[0] = new Variant(groupId);
                }

                return err;
            }
            // RemoveGroup takes only the group's NodeId and produces no output.
            if (methodHandle.MethodDeclarationId == MethodIds.PubSubConnectionType_RemoveGroup)
            {
                StatusCode err = methods.RemoveGroup(
                    context,
                    this,
                    inputArguments[0].ToNodeId());

                return err;
            }
            // Any other method declaration id is rejected.
            return StatusCodes.BadMethodInvalid;
        }

        /// <summary>
        /// Gets or sets the PubSubConnection methods.
        /// </summary>
        public IPubSubConnectionMethods PubSubConnectionMethods { get; set; }

        /// <summary>
        /// Gets or sets the PubSubConnection async methods.
        /// </summary>
        public IPubSubConnectionAsyncMethods PubSubConnectionAsyncMethods { get; set; }

        /// <summary>
        /// Handles a asynchronous call to an instance method.
        /// </summary>
        /// <param name="context">The context.</param>
        /// <param name="methodHandle">The method to call.</param>
        /// <param name="inputArguments">The input arguments.</param>
        /// <returns>Any error.</returns>
        public virtual async Task<CallMethodResult> DispatchMethodAsync(
            RequestContext context,
            MethodHandle methodHandle,
            IList<Variant> inputArguments)
        {
            // The async handler property takes precedence over this instance.
            IPubSubConnectionAsyncMethods methods = PubSubConnectionAsyncMethods ?? (this as IPubSubConnectionAsyncMethods);

            StatusCode callResult;
            // Nothing here fills this collection, so it is returned empty.
            StatusCodeCollection inputArgumentResults = new StatusCodeCollection();

            VariantCollection outputArguments = new VariantCollection();

            if (methods == null)
            {
                callResult = StatusCodes.BadNotImplemented;
            }

            else if (methodHandle.MethodDeclarationId == MethodIds.PubSubConnectionType_AddReaderGroup)
            {
                // The request's cancellation token is passed on. ConfigureAwait(false) lets the
                // continuation run without returning to the caller's context.
                var result = await methods.AddReaderGroupAsync(
                    context,
                    this,
                    inputArguments[0].GetValue<ReaderGroupDataType>(new ReaderGroupDataType()),
                    context.CancellationToken
                ).ConfigureAwait(false);

                callResult = result.StatusCode;

                if (callResult.IsGood())
                {
                    // The group id is appended only on success, so a failed call returns an empty
                    // output list.
                    outputArguments.Add(new Variant(result.GroupId));
                }
            }
            else if (methodHandle.MethodDeclarationId == MethodIds.PubSubConnectionType_AddWriterGroup)
            {
                var result = await methods.AddWriterGroupAsync(
                    context,
                    this,
                    inputArguments[0].GetValue<WriterGroupDataType>(new WriterGroupDataType()),
                    context.CancellationToken
                ).ConfigureAwait(false);

                callResult = result.StatusCode;

                if (callResult.IsGood())
                {
                    outputArguments.Add(new Variant(result.GroupId));
                }
            }
            else if (methodHandle.MethodDeclarationId == MethodIds.PubSubConnectionType_RemoveGroup)
            {
                callResult = await methods.RemoveGroupAsync(
                    context,
                    this,
                    inputArguments[0].ToNodeId(),
                    context.CancellationToken
                ).ConfigureAwait(false);
            }

            else
            {
                callResult = StatusCodes.BadMethodInvalid;
            }

            // The status, the input results and the outputs are returned together, including when
            // no handler was found.
            return new CallMethodResult() {
                StatusCode = callResult,
                InputArgumentResults = inputArgumentResults,
                OutputArguments = outputArguments
            };
        }

        /// <summary>
        /// The result of AddReaderGroupAsync.
        /// </summary>
        public struct AddReaderGroupAsyncResult
        {
            /// <summary/>
            public StatusCode StatusCode;
            /// <summary/>
            public NodeId GroupId;
        }

        /// <summary>
        /// The result of AddWriterGroupAsync.
        /// </summary>
        public struct AddWriterGroupAsyncResult
        {
            /// <summary/>
            public StatusCode StatusCode;
            /// <summary/>
            public NodeId GroupId;
        }
        #endregion
    }
    #endregion
}
