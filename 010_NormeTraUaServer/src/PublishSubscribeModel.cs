/*
 * Holds the live PubSub object tree of a server, made of connections, published data sets and
 * optional security groups, and applies configuration change requests to it. A request pairs a
 * configuration document with references that each point at one element by index and carry
 * operation flags. UpdateConfiguration runs these references in fixed passes of match, remove,
 * modify and add, records a status, node id and optional value per reference, and then drops
 * pushed security groups that no secured group or reader still uses. Per-kind counters follow the
 * successful reference-driven adds and removes and are checked against the capability limits. The
 * stored configuration is loaded through a supplied callback on activation and saved through
 * another after fully successful changes and on deactivation, while method calls and a nested
 * selector handle connection methods, key push and retrieval, and the choice of the security group
 * each connection uses.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Linq;
using System.Threading.Tasks;
using NormeTra.UaBase;
using Trace = NormeTra.UaBase.TraceBase<NormeTra.UaServer.TraceServerModuleInfo>;
namespace NormeTra.UaServer
{
    /// <summary>
    /// A node that represents a PubSub network.
    /// </summary>
    [UaTypeDefinition(NodeId = (ushort)NormeTra.UaBase.ObjectTypes.PublishSubscribeType, NamespaceUri = NormeTra.UaBase.Namespaces.OpcUa)]
    [UaAutoNodeVersion]
    public class PublishSubscribeModel : NormeTra.UaServer.PubSubKeyServiceModel, IEnumerable<PubSubConnectionModel>, INotifyCollectionChanged, IDataSetLocator, IActivatableModel, IDisposable, IPublishSubscribeMethods
    {
        #region Fields
        /// <summary>
        /// Live connection models in the order they were added. Each one is disposed when removed
        /// by name or when this model is disposed, and enumerating this model walks this list
        /// directly.
        /// </summary>
        private List<PubSubConnectionModel> m_connections;
        /// <summary>
        /// Passed unchanged to every connection created by AddConnection. The constructor does not
        /// check it, so it may be null.
        /// </summary>
        private IKeyCredentialProvider m_credentialProvider;
        private MessageContext m_messageContext;
        private IPubSubSecurityGroupProvider m_securityProvider;
        /// <summary>
        /// Created only when the connection provider can use security groups, otherwise null. When
        /// null, no pushed groups are pruned after an update.
        /// </summary>
        private PushSecurityGroupManager m_pushSecurityGroupManager;
        /// <summary>
        /// Persistence callbacks, either of which may be null. Without a load callback activation
        /// applies nothing, and without a save callback saving does nothing.
        /// </summary>
        private Func<PubSubConfiguration2DataType> m_loadConfiguration;
        private Action<PubSubConfiguration2DataType> m_saveConfiguration;
        /// <summary>
        /// Counts of elements created by reference-driven adds and lowered by the matching
        /// reference-driven removes. IsMaxReached compares them with the PubSubCapablities limits
        /// before each add. Remove-and-re-add during a modify and the folder method handlers leave
        /// them unchanged.
        /// </summary>
        private UInt32 m_pubSubConnectionCount;
        private UInt32 m_writerGroupCount;
        private UInt32 m_readerGroupCount;
        private UInt32 m_dataSetWriterCount;
        private UInt32 m_dataSetReaderCount;
        private UInt32 m_securityGroupCount;
        private UInt32 m_publishedDataSetCount;

        /// <summary>
        /// All reference-kind bits of a configuration mask. Masking with it separates which kind of
        /// element a reference targets from its operation bits such as add, remove, modify or
        /// match.
        /// </summary>
        private const PubSubConfigurationRefMask ReferencesMask =
            PubSubConfigurationRefMask.ReferenceWriter |
            PubSubConfigurationRefMask.ReferenceReader |
            PubSubConfigurationRefMask.ReferenceWriterGroup |
            PubSubConfigurationRefMask.ReferenceReaderGroup |
            PubSubConfigurationRefMask.ReferenceConnection |
            PubSubConfigurationRefMask.ReferencePubDataset |
            PubSubConfigurationRefMask.ReferenceSubDataset |
            PubSubConfigurationRefMask.ReferenceSecurityGroup |
            PubSubConfigurationRefMask.ReferencePushTarget;

        /// <summary>
        /// Backing fields for the observable properties further down. Their setters go through
        /// SetField with the property name, and a change of the version field drives
        /// PubSubConfiguration.LastModifiedTime.
        /// </summary>
        private NormeTra.UaBase.KeyValuePair[] m_ConfigurationProperties;
        private UInt32? m_ConfigurationVersion;
        private UInt64? m_DefaultDatagramPublisherId;
        private EndpointDescription[] m_DefaultSecurityKeyServices;
        private string[] m_SupportedTransportProfiles;
        #endregion

        #region Protected/Private Properties
        /// <summary>
        /// Variable service handed to the published data set folder and to every connection created
        /// here.
        /// </summary>
        private protected IPubSubVariableService VariableService { get; }

        /// <summary>
        /// Transport source. Its profile list and its security group capability are read in the
        /// constructor, and every new connection receives it.
        /// </summary>
        protected IPubSubConnectionProvider ConnectionProvider { get; }
        #endregion

        #region Constructors
        /// <summary>
        /// Initializes the object.
        /// </summary>
        internal PublishSubscribeModel(MessageContext messageContext,
            string applicationUri,
            IPubSubVariableService variableService,
            IPubSubConnectionProvider connectionProvider,
            IPubSubSecurityGroupProvider securityProvider,
            IKeyCredentialProvider credentialProvider,
            Func<PubSubConfiguration2DataType> loadConfiguration,
            Action<PubSubConfiguration2DataType> saveConfiguration)
        {
            // Only these four arguments are required. The security provider, credential provider
            // and both persistence callbacks may be null.
            if (messageContext == null) { throw new ArgumentNullException(nameof(messageContext)); }
            if (applicationUri == null) { throw new ArgumentNullException(nameof(applicationUri)); }
            if (variableService == null) { throw new ArgumentNullException(nameof(variableService)); }
            if (connectionProvider == null) { throw new ArgumentNullException(nameof(connectionProvider)); }

            m_messageContext = messageContext;
            m_connections = new List<PubSubConnectionModel>();
            m_credentialProvider = credentialProvider;
            m_loadConfiguration = loadConfiguration;
            m_saveConfiguration = saveConfiguration;

            // AddPublishedDataSet and RemovePublishedDataSet delegate to this folder, and
            // ToDataType walks it recursively.
            PublishedDataSets = new DataSetFolderModel(variableService);

            VariableService = variableService;
            ConnectionProvider = connectionProvider;

            // The supported transport profiles are read from the provider once, when the model is
            // constructed.
            SupportedTransportProfiles = connectionProvider.SupportedTransportProfiles;

            Status = new PubSubStatusModel {
                State = NormeTra.UaBase.PubSubState.Operational,
            };

            // The configuration node refers back to this model and is marked writable for clients.
            PubSubConfiguration = new PubSubConfigurationModel(this) {
                Writable = true,
                UserWritable = true,
            };

            PubSubCapablities = new PubSubCapabilitiesModel();
            // Security groups, the push manager and the key push and pull capabilities are set up
            // only when the provider supports them. SecurityGroups is not assigned otherwise, and
            // the push manager stays null.
            if (connectionProvider.CanUseSecurityGroups)
            {
                // by default there are no security groups
                var folderMethods = new NotSupportedSecurityGroupFolderMethods();
                // The folder gets method handlers that answer every folder method with
                // BadNotSupported. Clients therefore cannot add or remove groups through method
                // calls, only through configuration references.
                SecurityGroups = new SecurityGroupFolderModel(folderMethods);
                m_pushSecurityGroupManager = new PushSecurityGroupManager();

                PubSubCapablities.SupportSecurityKeyPush = true;
                PubSubCapablities.SupportSecurityKeyPull = true;
            }

            // The selector is built even without security group support. In that case it has no
            // local folder or push manager and can only defer to the supplied provider.
            m_securityProvider = new SecurityGroupSelector(
                applicationUri,
                SecurityGroups,
                m_pushSecurityGroupManager,
                securityProvider);

            // Keeps PubSubConfiguration.LastModifiedTime in step with ConfigurationVersion by
            // converting the version number to a time with VersionTime. A null version leaves the
            // time as it was.
            PropertyChanged += (o, e) =>
            {
                if (e.PropertyName == nameof(ConfigurationVersion))
                {
                    if (ConfigurationVersion is UInt32 v)
                    {
                        PubSubConfiguration.LastModifiedTime = VersionTime.ToDateTime(v);
                    }
                }
            };
        }

        /// <summary>
        /// Creates a live connection from its configuration, appends it and raises
        /// CollectionChanged with an Add action. It does not check for duplicate names or touch the
        /// connection counter. The reference-driven AddConnection does both before calling this.
        /// </summary>
        internal PubSubConnectionModel AddConnection(PubSubConnectionDataType configuration)
        {
            var connection = new PubSubConnectionModel(
                configuration,
                m_messageContext,
                ConnectionProvider,
                this,
                VariableService,
                m_securityProvider,
                m_credentialProvider);

            m_connections.Add(connection);

            CollectionChanged?.Invoke(this,
                new NotifyCollectionChangedEventArgs(
                    NotifyCollectionChangedAction.Add,
                    connection));

            return connection;
        }

        /// <summary>
        /// Thin wrappers over the published data set folder. Callers treat a null result from the
        /// add as a name already in use.
        /// </summary>
        private StatusCode RemovePublishedDataSet(string dataSetName)
        {
            return PublishedDataSets.RemovePublishedDataSet(dataSetName);
        }

        private PublishedDataSetModel AddPublishedDataSet(PublishedDataSetDataType dataSet)
        {
            return PublishedDataSets.AddPublishedDataSet(dataSet);
        }

        /// <summary>
        /// Removes the first connection with the given name. With no match, FirstOrDefault yields
        /// null and List.Remove(null) returns false, so the result is false and no event is raised.
        /// On success listeners see the Remove event before the connection is disposed.
        /// </summary>
        internal bool RemoveConnection(string name)
        {
            var con = m_connections.FirstOrDefault(c => c.Name == name);

            if (m_connections.Remove(con))
            {
                CollectionChanged?.Invoke(this, new NotifyCollectionChangedEventArgs(
                            NotifyCollectionChangedAction.Remove, con));

                con.Dispose();
                return true;
            }

            return false;
        }

        /// <summary>
        /// Returns BadNotSupported when this server has no security group folder. AddSecurityGroup
        /// below throws the same code instead of returning it.
        /// </summary>
        internal StatusCode RemoveSecurityGroup(string securityGroupName)
        {
            if (SecurityGroups == null)
            {
                return StatusCodes.BadNotSupported;
            }

            return SecurityGroups.RemoveSecurityGroup(securityGroupName);
        }

        internal SecurityGroupModel AddSecurityGroup(SecurityGroupDataType securityGroup)
        {
            if (SecurityGroups == null)
            {
                throw new StatusException(StatusCodes.BadNotSupported);
            }

            return SecurityGroups.AddSecurityGroup(securityGroup);
        }
        #endregion

        #region Public Events
        /// <summary>
        /// An event that is raised when a collection is changed.
        /// </summary>
        public event NotifyCollectionChangedEventHandler CollectionChanged;
        #endregion

        #region IEnumerable<PubSubConnectionModel> Members
        /// <summary>
        /// Returns an enumerator that iterates through a collection.
        /// </summary>
        public IEnumerator<PubSubConnectionModel> GetEnumerator()
        {
            // Returns the list's own enumerator, so adding or removing connections while
            // enumerating makes the enumerator throw on its next step.
            return m_connections.GetEnumerator();
        }

        /// <summary>
        /// Returns an enumerator that iterates through a collection.
        /// </summary>
        IEnumerator IEnumerable.GetEnumerator()
        {
            return m_connections.GetEnumerator();
        }
        #endregion

        #region Public Methods
        /// <summary>
        /// Builds a configuration document from the live model. Child collections are produced only
        /// when IncludeChildren is set, otherwise connections, data sets and security groups are
        /// null. Enabled is always true, a null version becomes 0, and data set classes, push
        /// targets and subscribed data sets are never filled.
        /// </summary>
        internal virtual PubSubConfiguration2DataType ToDataType(PubSubDataTypeFlags flags)
        {
            PublishedDataSetDataTypeCollection publishedDataSets;
            SecurityGroupDataTypeCollection securityGroups;
            PubSubConnectionDataTypeCollection connections;

            if ((flags & PubSubDataTypeFlags.IncludeChildren) != 0)
            {
                publishedDataSets = new PublishedDataSetDataTypeCollection();
                CollectPublishedDataSets(publishedDataSets, this.PublishedDataSets, flags);

                securityGroups = new SecurityGroupDataTypeCollection();
                // CollectSecurityGroups returns at once for a null folder, which leaves this
                // collection empty rather than null.
                CollectSecurityGroups(securityGroups, this.SecurityGroups, flags);

                // Each connection serialises itself, including its groups, with the same flags.
                var cons = this.m_connections.Select(c => c.ToDataType(flags));
                connections = new PubSubConnectionDataTypeCollection(cons);
            }
            else
            {
                publishedDataSets = null;
                securityGroups = null;
                connections = null;
            }

            return new PubSubConfiguration2DataType {
                ConfigurationProperties = (KeyValuePairCollection)this.ConfigurationProperties,
                ConfigurationVersion = this.ConfigurationVersion ?? default,
                Connections = connections,
                DataSetClasses = null,
                DefaultSecurityKeyServices = (EndpointDescriptionCollection)this.DefaultSecurityKeyServices,
                Enabled = true,
                PublishedDataSets = publishedDataSets,
                PubSubKeyPushTargets = null,
                SubscribedDataSets = null,
                SecurityGroups = securityGroups,
            };
        }

        /// <summary>
        /// Applies the stored configuration as if every element in it were being added. Failures
        /// are logged and never thrown, so activation continues with whatever part was applied.
        /// </summary>
        private void LoadConfiguration()
        {
            try
            {
                if (Trace.IncludeInfo)
                {
                    Trace.Info("Load PubSub configuration.");
                }

                // A missing callback and a callback that returns null both leave the model
                // unchanged.
                var conf = m_loadConfiguration?.Invoke();

                if (conf == null)
                {
                    return;
                }

                // The references are derived from the stored document itself, all with the
                // ElementAdd operation.
                var refs = conf.GetReferences(PubSubConfigurationRefMask.ElementAdd).ToArray();

                // The key server admin role is supplied so that stored security groups pass the
                // role checks.
                var roles = new[] {
                    ObjectIds.WellKnownRole_SecurityKeyServerAdmin
                };

                // donotPersist stops the load from saving the same data straight back.
                var result = UpdateConfiguration(conf, true, refs, roles, donotPersist: true);

                // A bad overall result is logged as a warning, and the load still completes.
                // Per-reference errors have already been traced during the update.
                if (result != null && !result.Result.IsGood())
                {
                    Trace.Warning($"PubSub persistence file could not be applied. '{result.Result}'");
                }
                else if (Trace.IncludeInfo)
                {
                    Trace.Info("Applied PubSub configuration.");
                }
            }
            catch (Exception e)
            {
                Trace.Warning(e, "Exception while loading the PubSub configuration.");
            }
        }

        /// <summary>
        /// Serialises the model with the PubSubBackup flags and hands the document to the save
        /// callback. Does nothing when no callback was supplied.
        /// </summary>
        private void SaveConfiguration()
        {
            if (m_saveConfiguration != null)
            {
                var conf = ToDataType(PubSubDataTypeFlags.PubSubBackup);

                m_saveConfiguration.Invoke(conf);
            }
        }

        /// <summary>
        /// Entry point for a configuration file. It unwraps the extension object body and accepts
        /// either the current configuration type or the older one. In both cases the version is
        /// stamped with VersionTime.Now, overwriting any version in the file.
        /// </summary>
        public PubSubConfigurationChangeResult UpdateConfiguration(
            UABinaryFileDataType file,
            bool requireCompleteUpdate,
            PubSubConfigurationRefDataType[] configurationReferences,
            NodeId[] roles)
        {
            // References are required. The roles may be null, which then fails every security
            // group change with BadUserAccessDenied.
            if (configurationReferences == null) { throw new ArgumentNullException(nameof(configurationReferences)); }

            // The body must be an ExtensionObject. A null or differently typed body falls through
            // to the BadTypeMismatch exception.
            if (file.Body.Value is ExtensionObject eo)
            {
                if (eo.Body is PubSubConfiguration2DataType conf2)
                {
                    if (Trace.IncludeInfo)
                    {
                        TraceBase<TraceStackModuleInfo>.Info("Update PubSub configuration:");
                    }

                    conf2.ConfigurationVersion = VersionTime.Now;
                    return UpdateConfiguration(
                        conf2,
                        requireCompleteUpdate,
                        configurationReferences,
                        roles);
                }
                else if (eo.Body is PubSubConfigurationDataType conf1)
                {
                    if (Trace.IncludeInfo)
                    {
                        TraceBase<TraceStackModuleInfo>.Info("Update PubSub configuration:");
                    }

                    // Only published data sets and connections are carried over from the older
                    // document. Everything else in the upgraded one stays at its default.
                    var upgraded = new PubSubConfiguration2DataType {
                        PublishedDataSets = conf1.PublishedDataSets,
                        Connections = conf1.Connections,
                        ConfigurationVersion = VersionTime.Now,
                    };

                    return UpdateConfiguration(
                        upgraded,
                        requireCompleteUpdate,
                        configurationReferences,
                        roles);
                }
            }

            throw new StatusException(StatusCodes.BadTypeMismatch,
                "The body of the file is not of the type PubSubConfiguration2DataType");
        }

        /// <summary>
        /// Public form, which always persists once changes succeed.
        /// </summary>
        public PubSubConfigurationChangeResult UpdateConfiguration(
            PubSubConfiguration2DataType conf,
            bool requireCompleteUpdate,
            PubSubConfigurationRefDataType[] references,
            NodeId[] roles)
        {
            return UpdateConfiguration(conf, requireCompleteUpdate, references, roles, false);
        }

        /// <summary>
        /// Applies the references in passes. Matching runs first so that matched names can be used
        /// by later name lookups, followed by removals, modifications and additions. ChangesApplied
        /// is true when any remove, modify or add succeeded, and matches alone do not count.
        /// </summary>
        private PubSubConfigurationChangeResult UpdateConfiguration(
            PubSubConfiguration2DataType conf,
            bool requireCompleteUpdate,
            PubSubConfigurationRefDataType[] references,
            NodeId[] roles,
            bool donotPersist)
        {
            var count = references.Length;
            // All three arrays are indexed like the references. A slot stays at its default when
            // no pass handles that reference.
            var ret = new PubSubConfigurationChangeResult {
                ReferencesResults = new StatusCode[count],
                ConfigurationObjects = new NodeId[count],
                ConfigurationValues = new PubSubConfigurationValueDataType[count],
            };

            // Non-empty default key services are refused before anything changes. The whole
            // request then fails with an exception rather than with per-reference codes.
            if (conf.DefaultSecurityKeyServices is { Count: > 0 })
            {
                throw new StatusException(StatusCodes.BadNotSupported,
                    "The DefaultSecurityKeyServices is not supported.");
            }

            // The version is taken from the document even if no reference succeeds. Through the
            // property change handler this also moves LastModifiedTime.
            ConfigurationVersion = conf.ConfigurationVersion;

            MatchElements(conf, references, count, ret);

            // Compound |= always evaluates its right side. The modify and add passes therefore run
            // even when an earlier pass already applied changes.
            var changesApplied = RemoveElements(conf, references, count, roles, ret);

            changesApplied |= ModifyElements(conf, references, count, roles, ret);

            changesApplied |= AddElements(conf, references, count, roles, ret);

            ret.ChangesApplied = changesApplied;

            // Drops pushed security groups from the push manager when no live writer group, reader
            // group or reader still points at them after the changes.
            if (m_pushSecurityGroupManager != null)
            {
                var configured = GetConfiguredPushSecurityGroupIds();
                m_pushSecurityGroupManager.RemoveAllExcept(configured);
            }

            // Persisting needs three conditions: the caller allowed it, something changed, and
            // every reference result is good. A partly failed request is still applied to the live
            // model but is not saved.
            if (!donotPersist && ret.ChangesApplied)
            {
                if (ret.ReferencesResults.All(s => s.IsGood()))
                {
                    SaveConfiguration();
                }
            }

            return ret;
        }

        /// <summary>
        ///  get securityGroups and the securityKeyService of all configured reader and writer groups
        /// </summary>
        private ISet<AbsoluteSecurityGroupId> GetConfiguredPushSecurityGroupIds()
        {
            var securityGroupIds = new HashSet<AbsoluteSecurityGroupId>();

            foreach (var c in m_connections)
            {
                foreach (var w in c.WriterGroups)
                {
                    // Only secured groups count. A mode of None or Invalid skips the group even if
                    // it names a push key service.
                    if (w.SecurityMode != MessageSecurityMode.None &&
                        w.SecurityMode != MessageSecurityMode.Invalid &&
                        TryGetPushSecurityGroupId(w.SecurityGroupId, w.SecurityKeyServices, out var sgId))
                    {
                        securityGroupIds.Add(sgId);
                    }
                }
                foreach (var r in c.ReaderGroups)
                {
                    if (r.SecurityMode != MessageSecurityMode.None &&
                        r.SecurityMode != MessageSecurityMode.Invalid
                        && TryGetPushSecurityGroupId(r.SecurityGroupId, r.SecurityKeyServices, out var sgId))
                    {
                        securityGroupIds.Add(sgId);
                    }

                    // Readers inside each reader group are checked one by one because each carries
                    // its own security settings. Writers are covered through their writer group
                    // only.
                    foreach (var d in r)
                    {
                        if (d.SecurityMode != MessageSecurityMode.None &&
                            d.SecurityMode != MessageSecurityMode.Invalid &&
                            TryGetPushSecurityGroupId(d.SecurityGroupId, d.SecurityKeyServices, out var readerSgId))
                        {
                            securityGroupIds.Add(readerSgId);
                        }
                    }
                }
            }
            return securityGroupIds;
        }

        /// <summary>
        /// Resolves a reference to a live reader. The connection and the group are found first,
        /// then ElementIndex picks the reader configuration whose name is looked up in the live
        /// group. The out code describes the first failing step, so an ElementIndex of 3 with two
        /// readers gives BadInvalidArgument.
        /// </summary>
        private DataSetReaderModel FindReader(
            PubSubConfigurationDataType conf,
            PubSubConfigurationRefDataType r,
            out StatusCode code)
        {
            var group = FindReaderGroup(conf, r, out code, out var groupConf);

            if (group == null)
            {
                return null;
            }

            // ElementIndex is checked against the document's reader list, because the name to look
            // up comes from the document, not from the live group.
            if (r.ElementIndex >= groupConf.DataSetReaders.Count)
            {
                code = new StatusCode(StatusCodes.BadInvalidArgument,
                    $"ElementIndex exceeds DataSetReaders count.");
                return null;
            }

            var d = groupConf.DataSetReaders[(int)r.ElementIndex];
            var reader = group.FindReader(d.Name);

            if (reader == null)
            {
                code = new StatusCode(StatusCodes.BadNoMatch,
                    $"The reader '{d.Name}' does not exist.");
                return null;
            }

            code = StatusCodes.Good;
            return reader;
        }

        /// <summary>
        /// Writer counterpart of FindReader, with the same lookup chain and failure codes.
        /// </summary>
        private DataSetWriterModel FindWriter(
            PubSubConfigurationDataType conf,
            PubSubConfigurationRefDataType r,
            out StatusCode code)
        {
            var group = FindWriterGroup(conf, r, out code, out var groupConf);

            if (group == null)
            {
                return null;
            }

            if (r.ElementIndex >= groupConf.DataSetWriters.Count)
            {
                code = new StatusCode(StatusCodes.BadInvalidArgument,
                    $"ElementIndex exceeds DataSetWriters count.");
                return null;
            }

            var d = groupConf.DataSetWriters[(int)r.ElementIndex];
            var writer = group.FindWriter(d.Name);

            if (writer == null)
            {
                code = new StatusCode(StatusCodes.BadNoMatch,
                    $"The writer '{d.Name}' does not exist.");
                return null;
            }

            code = StatusCodes.Good;
            return writer;
        }

        /// <summary>
        /// Finds the connection, checks GroupIndex against the document's writer groups, then looks
        /// up the live group by the configured name. On a name miss the result is null but the out
        /// configuration is still set, and code becomes BadNoMatch.
        /// </summary>
        private WriterGroupModel FindWriterGroup(
            PubSubConfigurationDataType conf,
            PubSubConfigurationRefDataType r,
            out StatusCode code,
            out WriterGroupDataType group)
        {
            var con = FindConnection(conf, r, out code, out var conCon);

            if (con == null)
            {
                group = null;
                return null;
            }

            // Indices are unsigned, so only the upper bound needs checking. The int count and the
            // unsigned index are compared as long values.
            if (r.GroupIndex >= conCon.WriterGroups.Count)
            {
                group = null;
                code = new StatusCode(StatusCodes.BadInvalidArgument,
                    $"GroupIndex exceeds WriterGroups count.");
                return null;
            }

            group = conCon.WriterGroups[(int)r.GroupIndex];
            // The name comes from the document, and MatchElements may already have replaced it
            // with the live name.
            var writerGroup = con.FindWriterGroup(group.Name);

            if (writerGroup == null)
            {
                code = new StatusCode(StatusCodes.BadNoMatch,
                    $"The writer group '{group.Name}' does not exist.");
            }

            return writerGroup;
        }

        /// <summary>
        /// Reader group counterpart of FindWriterGroup, with the same lookup chain and codes.
        /// </summary>
        private ReaderGroupModel FindReaderGroup(
            PubSubConfigurationDataType conf,
            PubSubConfigurationRefDataType r,
            out StatusCode code,
            out ReaderGroupDataType group)
        {
            var con = FindConnection(conf, r, out code, out var conCon);

            if (con == null)
            {
                group = null;
                return null;
            }

            if (r.GroupIndex >= conCon.ReaderGroups.Count)
            {
                group = null;
                code = new StatusCode(StatusCodes.BadInvalidArgument,
                    $"GroupIndex exceeds ReaderGroups count.");
                return null;
            }

            group = conCon.ReaderGroups[(int)r.GroupIndex];
            var writerGroup = con.FindReaderGroup(group.Name);

            if (writerGroup == null)
            {
                code = new StatusCode(StatusCodes.BadNoMatch,
                    $"The reader group '{group.Name}' does not exist.");
            }

            return writerGroup;
        }

        /// <summary>
        /// Connections are normally looked up by name. Only when the configured name is null and
        /// the reference carries the match flag is IsMatch used instead, which lets a nameless
        /// entry bind to an existing connection by its settings.
        /// </summary>
        private PubSubConnectionModel FindConnection(
            PubSubConfigurationDataType conf,
            PubSubConfigurationRefDataType r,
            out StatusCode code,
            out PubSubConnectionDataType con)
        {

            // The out configuration is null only for an index out of range. When the name is not
            // found it is still set, so callers can read it.
            if (r.ConnectionIndex >= conf.Connections.Count)
            {
                code = new StatusCode(StatusCodes.BadInvalidArgument,
                    $"ConnectionIndex exceeds Connections count.");
                con = null;
                return null;
            }

            // The local variable and the out variable both refer to the same document entry.
            var cn = con = conf.Connections[(int)r.ConnectionIndex];
            PubSubConnectionModel c;

            if (cn.Name == null && r.ConfigurationMask.HasFlag(PubSubConfigurationRefMask.ElementMatch))
            {
                c = m_connections.FirstOrDefault(cn2 => cn2.IsMatch(cn));
            }
            else
            {
                c = m_connections.FirstOrDefault(cn2 => cn2.Name == cn.Name);
            }

            if (c == null)
            {
                code = new StatusCode(StatusCodes.BadNotFound,
                    $"The connection '{cn.Name}' does not exist.");
            }
            else
            {
                code = StatusCodes.Good;
            }

            return c;
        }

        /// <summary>
        /// Matches the connection of the given reference using IsMatch.
        /// </summary>
        private void MatchConnection(
            PubSubConfigurationDataType conf,
            PubSubConfigurationRefDataType r,
            out StatusCode code,
            out NodeId nodeId,
            out PubSubConfigurationValueDataType value)
        {
            if (r.ConnectionIndex >= conf.Connections.Count)
            {
                code = new StatusCode(StatusCodes.BadInvalidArgument,
                    $"ConnectionIndex exceeds Connections count.");
                nodeId = null;
                value = null;
                return;
            }

            // Unlike FindConnection, this ignores the name and always matches by content.
            var cn = conf.Connections[(int)r.ConnectionIndex];
            var con = m_connections.FirstOrDefault(cn2 => cn2.IsMatch(cn));

            if (con == null)
            {
                value = null;
                nodeId = null;
                code = new StatusCode(StatusCodes.BadNoMatch,
                    $"The connection was not matched.");
                return;
            }

            nodeId = con.NodeId;
            code = StatusCodes.Good;
            // The reply tells the client the server-side name and the publisher id of the matched
            // connection.
            value = new PubSubConfigurationValueDataType {
                ConfigurationElement = r,
                Name = con.Name,
                Identifier = new Variant(con.PublisherId),
            };
        }

        /// <summary>
        /// Removes the writer named by the referenced writer configuration from its live group, and
        /// lowers the writer count on success. Errors from the lookup chain are passed through, and
        /// an unknown name gives BadNoMatch.
        /// </summary>
        private StatusCode RemoveWriter(
            PubSubConfiguration2DataType conf,
            PubSubConfigurationRefDataType r)
        {
            var group = FindWriterGroup(conf, r, out var code, out var groupConf);

            if (group == null)
            {
                return code;
            }

            if (r.ElementIndex >= groupConf.DataSetWriters.Count)
            {
                return new StatusCode(StatusCodes.BadInvalidArgument,
                    $"ElementIndex exceeds DataSetWriters count.");
            }

            var d = groupConf.DataSetWriters[(int)r.ElementIndex];

            // The value the group reports for the removed writer is discarded here, while
            // RemoveAndReaddWriter keeps it.
            if (group.RemoveWriter(d.Name, out var _))
            {
                m_dataSetWriterCount--;
                return StatusCodes.Good;
            }

            return new StatusCode(StatusCodes.BadNoMatch,
                $"The writer '{d.Name}' does not exist.");
        }

        /// <summary>
        /// Adds one writer to an existing live writer group. The capability limit is checked before
        /// any lookup, so a full server answers BadResourceUnavailable even for a bad index. The
        /// group may throw a StatusException or return null with its own code, and both end up in
        /// the out code.
        /// </summary>
        private void AddWriter(
            PubSubConfiguration2DataType conf,
            PubSubConfigurationRefDataType r,
            NodeId[] roles,
            out StatusCode code,
            out NodeId nodeId,
            out PubSubConfigurationValueDataType value)
        {
            nodeId = NodeId.Null;
            value = null;

            // With MaxDataSetWriters at 10 and 10 writers already counted, the add is refused. A
            // limit of 0 or null means no limit.
            if (IsMaxReached(m_dataSetWriterCount, PubSubCapablities.MaxDataSetWriters))
            {
                code = StatusCodes.BadResourceUnavailable;
                return;
            }

            var group = FindWriterGroup(conf, r, out code, out var groupConf);

            if (group == null)
            {
                return;
            }

            if (r.ElementIndex >= groupConf.DataSetWriters.Count)
            {
                code = new StatusCode(StatusCodes.BadInvalidArgument,
                    $"ElementIndex exceeds DataSetWriters count.");
                return;
            }

            var d = groupConf.DataSetWriters[(int)r.ElementIndex];
            DataSetWriterModel writer;

            try
            {
                // The group receives the request roles. Null is passed where RemoveAndReaddWriter
                // passes the value taken from the removed writer.
                writer = group.AddWriter(d, roles, null, out code);
            }
            catch (StatusException e)
            {
                code = e.StatusCode;
                return;
            }

            if (writer != null)
            {
                // Counted only when the group returned a writer. A null result keeps whatever code
                // the group set.
                m_dataSetWriterCount++;
                code = StatusCodes.Good;
                nodeId = writer.NodeId;

                // return the name and id
                // their values depend on the add configuration (this is allowed by the spec)
                if (d.Name != writer.Name || d.DataSetWriterId != writer.DataSetWriterId)
                {
                    value = new PubSubConfigurationValueDataType
                    {
                        ConfigurationElement = r,
                        Name = writer.Name,
                        Identifier = writer.DataSetWriterId,
                    };
                }
            }
        }

        private StatusCode RemoveReader(
            PubSubConfiguration2DataType conf,
            PubSubConfigurationRefDataType r)
        {
            var group = FindReaderGroup(conf, r, out var code, out var groupConf);

            if (group == null)
            {
                return code;
            }

            if (r.ElementIndex >= groupConf.DataSetReaders.Count)
            {
                return new StatusCode(StatusCodes.BadInvalidArgument,
                    $"ElementIndex exceeds DataSetReaders count.");
            }

            var d = groupConf.DataSetReaders[(int)r.ElementIndex];

            if (group.RemoveReader(d.Name))
            {
                m_dataSetReaderCount--;
                return StatusCodes.Good;
            }

            return new StatusCode(StatusCodes.BadNoMatch,
                $"The reader '{d.Name}' does not exist.");
        }

        /// <summary>
        /// Same flow as AddWriter, applied to readers, with one extra check. When the reader
        /// carries metadata and MaxFieldsPerDataSet is above zero, more fields than the limit give
        /// BadResourceUnavailable, for example 12 fields against a limit of 10.
        /// </summary>
        private void AddReader(
            PubSubConfiguration2DataType conf,
            PubSubConfigurationRefDataType r,
            NodeId[] roles,
            out StatusCode code,
            out NodeId nodeId,
            out PubSubConfigurationValueDataType value)
        {
            nodeId = NodeId.Null;
            value = null;


            if (IsMaxReached(m_dataSetReaderCount, PubSubCapablities.MaxDataSetReaders))
            {
                code = StatusCodes.BadResourceUnavailable;
                return;
            }

            var group = FindReaderGroup(conf, r, out code, out var groupConf);

            if (group == null)
            {
                return;
            }

            if (r.ElementIndex >= groupConf.DataSetReaders.Count)
            {
                code = new StatusCode(StatusCodes.BadInvalidArgument,
                    $"ElementIndex exceeds DataSetReaders count.");
                return;
            }

            var d = groupConf.DataSetReaders[(int)r.ElementIndex];

            if (d.DataSetMetaData != null &&
                PubSubCapablities.MaxFieldsPerDataSet > 0 &&
                d.DataSetMetaData.Fields.Count > PubSubCapablities.MaxFieldsPerDataSet)
            {
                code = StatusCodes.BadResourceUnavailable;
                return;
            }

            DataSetReaderModel reader;

            try
            {
                // Exceptions from the group become the code. The group may also return null and
                // set the code itself.
                reader = group.AddReader(d, roles, out code);
            }
            catch (StatusException e)
            {
                code = e.StatusCode;
                return;
            }

            if (reader != null)
            {
                m_dataSetReaderCount++;
                code = StatusCodes.Good;
                nodeId = reader.NodeId;

                // return the name and id
                // their values depend on the add configuration (this is allowed by the spec)
                if (d.Name != reader.Name || d.DataSetWriterId != reader.DataSetWriterId)
                {
                    value = new PubSubConfigurationValueDataType
                    {
                        ConfigurationElement = r,
                        Name = reader.Name,
                        Identifier = reader.DataSetWriterId,
                    };
                }
            }
        }

        /// <summary>
        /// Updates a live reader in place. If Update answers BadRequestNotAllowed, the reader is
        /// removed and added again from the new configuration, which can give it a new node id. Any
        /// other code from Update is returned as it is.
        /// </summary>
        private void ModifyReader(
            PubSubConfiguration2DataType conf,
            PubSubConfigurationRefDataType r,
            NodeId[] roles,
            out StatusCode code,
            out NodeId nodeId)
        {
            var node = FindReader(conf, r, out code);

            if (node != null)
            {
                // FindReader has already checked all three indices against this document, so these
                // lookups stay in range.
                var configuration = conf.Connections[(int)r.ConnectionIndex].ReaderGroups[(int)r.GroupIndex]
                    .DataSetReaders[(int)r.ElementIndex];

                nodeId = node.NodeId;
                code = node.Update(configuration, roles);

                // remove and re-add
                if (code.Code == StatusCodes.BadRequestNotAllowed)
                {
                    // The group lookup repeats checks that FindReader already passed, so it
                    // reaches the same live group.
                    var group = FindReaderGroup(conf, r, out _, out _);
                    RemoveAndReaddReader(group, configuration, roles, out code, out nodeId);
                }
            }
            else
            {
                nodeId = NodeId.Null;
            }
        }

        /// <summary>
        /// Lookup failures are ignored here. A reference that resolves to nothing simply causes no
        /// state change.
        /// </summary>
        private void EnterConfiguringStateReader(
            PubSubConfiguration2DataType conf,
            PubSubConfigurationRefDataType r)
        {
            var reader = FindReader(conf, r, out var _);
            reader?.EnterConfiguringState();
        }

        private void LeaveConfiguringStateReader(
            PubSubConfiguration2DataType conf,
            PubSubConfigurationRefDataType r)
        {
            var reader = FindReader(conf, r, out var _);
            reader?.LeaveConfiguringState();
        }

        /// <summary>
        /// Removes the reader by name and adds it again with the given configuration and roles. A
        /// failed removal throws InvalidOperationException. A failed add leaves the reader removed,
        /// with the group's code or the exception's code and a null node id.
        /// </summary>
        private void RemoveAndReaddReader(
            ReaderGroupModel group,
            DataSetReaderDataType configuration,
            NodeId[] roles,
            out StatusCode code,
            out NodeId nodeId)
        {
            nodeId = null;

            if (group.RemoveReader(configuration.Name))
            {
                try
                {
                    var reader = group.AddReader(configuration, roles, out code);

                    if (reader != null)
                    {
                        code = StatusCodes.Good;
                        nodeId = reader.NodeId;
                    }
                }
                catch (StatusException e)
                {
                    code = new StatusCode(e);
                }
            }
            else
            {
                throw new InvalidOperationException("Cannot remove reader " + configuration.Name);
            }
        }

        /// <summary>
        /// Writer counterpart of ModifyReader: an in-place update first, then remove and re-add
        /// when Update answers BadRequestNotAllowed.
        /// </summary>
        private void ModifyWriter(
            PubSubConfiguration2DataType conf,
            PubSubConfigurationRefDataType r,
            NodeId[] roles,
            out StatusCode code,
            out NodeId nodeId)
        {
            var node = FindWriter(conf, r, out code);

            if (node != null)
            {
                var configuration = conf.Connections[(int)r.ConnectionIndex]
                 .WriterGroups[(int)r.GroupIndex]
                 .DataSetWriters[(int)r.ElementIndex];

                nodeId = node.NodeId;
                code = node.Update(configuration, roles);

                // remove and re-add
                if (code.Code == StatusCodes.BadRequestNotAllowed)
                {
                    var group = FindWriterGroup(conf, r, out _, out _);
                    RemoveAndReaddWriter(group, configuration, roles, out code, out nodeId);
                }
            }
            else
            {
                nodeId = NodeId.Null;
            }
        }

        private void EnterConfiguringStateWriter(
            PubSubConfiguration2DataType conf,
            PubSubConfigurationRefDataType r)
        {
            var writer = FindWriter(conf, r, out var _);
            writer?.EnterConfiguringState();
        }

        private void LeaveConfiguringStateWriter(
            PubSubConfiguration2DataType conf,
            PubSubConfigurationRefDataType r)
        {
            var writer = FindWriter(conf, r, out var _);
            writer?.LeaveConfiguringState();
        }

        /// <summary>
        /// Works like RemoveAndReaddReader, except that the value the group reports when removing
        /// the writer is passed back into AddWriter, so the new writer is created with it. Also
        /// used to rebuild every writer of a published data set that was modified.
        /// </summary>
        private void RemoveAndReaddWriter(
            WriterGroupModel group,
            DataSetWriterDataType configuration,
            NodeId[] roles,
            out StatusCode code,
            out NodeId nodeId)
        {
            nodeId = null;

            if (group.RemoveWriter(configuration.Name, out var valueRank))
            {
                try
                {
                    var writer = group.AddWriter(configuration, roles, valueRank, out code);

                    if (writer != null)
                    {
                        code = StatusCodes.Good;
                        nodeId = writer.NodeId;
                    }
                }
                catch (StatusException e)
                {
                    code = e.StatusCode;
                }
            }
            else
            {
                throw new InvalidOperationException("Cannot remove writer " + configuration.Name);
            }
        }

        /// <summary>
        /// Removes a live writer group by the name in the referenced group configuration, and
        /// lowers the group count on success. Lookups fail with the connection's code, or with
        /// BadInvalidArgument when GroupIndex is out of range.
        /// </summary>
        private StatusCode RemoveWriterGroup(
            PubSubConfiguration2DataType conf,
            PubSubConfigurationRefDataType r)
        {
            var con = FindConnection(conf, r, out var code, out var conCon);

            if (con == null)
            {
                return code;
            }

            if (r.GroupIndex >= conCon.WriterGroups.Count)
            {
                return new StatusCode(StatusCodes.BadInvalidArgument,
                    $"GroupIndex exceeds WriterGroups count.");
            }

            var gr = conCon.WriterGroups[(int)r.GroupIndex];

            if (con.RemoveWriterGroup(gr.Name))
            {
                m_writerGroupCount--;
                return StatusCodes.Good;
            }

            return new StatusCode(StatusCodes.BadNoMatch,
                $"The writer group '{gr.Name}' does not exist.");
        }

        /// <summary>
        /// Adds a writer group to an existing live connection after the limit and GroupIndex
        /// checks. The connection decides the final name and WriterGroupId, and a value is returned
        /// only when either of them differs from the request.
        /// </summary>
        private void AddWriterGroup(
            PubSubConfiguration2DataType conf,
            PubSubConfigurationRefDataType r,
             out StatusCode code,
            out NodeId nodeId,
            out PubSubConfigurationValueDataType value)
        {
            nodeId = NodeId.Null;
            value = null;

            if (IsMaxReached(m_writerGroupCount, PubSubCapablities.MaxWriterGroups))
            {
                code = StatusCodes.BadResourceUnavailable;
                return;
            }

            var con = FindConnection(conf, r, out code, out var conCon);

            if (con == null)
            {
                return;
            }

            if (r.GroupIndex >= conCon.WriterGroups.Count)
            {
                code = new StatusCode(StatusCodes.BadInvalidArgument,
                    $"GroupIndex exceeds WriterGroups count.");
                return;
            }

            var gr = conCon.WriterGroups[(int)r.GroupIndex];
            // The connection may return null and set the code itself. The count rises only when a
            // group is returned.
            var group = con.AddWriterGroup(gr, out code);

            if (group != null)
            {
                m_writerGroupCount++;
                code = StatusCodes.Good;
                nodeId = group.NodeId;

                // return the name and id
                // their values depend on the add configuration (this is allowed by the spec)
                if (gr.Name != group.Name || gr.WriterGroupId != group.WriterGroupId)
                {
                    value = new PubSubConfigurationValueDataType
                    {
                        ConfigurationElement = r,
                        Name = group.Name,
                        Identifier = group.WriterGroupId,
                    };
                }
            }
        }

        /// <summary>
        /// Writer groups are updated in place only. Unlike readers, writers and data sets there is
        /// no remove-and-re-add fallback, so a refusing code from Update is reported as it is.
        /// </summary>
        private void ModifyWriterGroup(
            PubSubConfiguration2DataType conf,
            PubSubConfigurationRefDataType r,
            out StatusCode code,
            out NodeId nodeId)
        {
            var group = FindWriterGroup(conf, r, out code, out var configuration);

            if (group != null)
            {
                // The out configuration of FindWriterGroup is the document entry that the update
                // applies.
                code = group.Update(configuration);
                nodeId = group.NodeId;
            }
            else
            {
                nodeId = NodeId.Null;
            }
        }

        private void EnterConfiguringStateWriterGroup(
            PubSubConfiguration2DataType conf,
            PubSubConfigurationRefDataType r)
        {
            var group = FindWriterGroup(conf, r, out var _, out var _);
            group?.EnterConfiguringState();
        }

        private void LeaveConfiguringStateWriterGroup(
            PubSubConfiguration2DataType conf,
            PubSubConfigurationRefDataType r)
        {
            var group = FindWriterGroup(conf, r, out var _, out var _);
            group?.LeaveConfiguringState();
        }

        /// <summary>
        /// Binds a writer group in the document to an existing live group through the connection's
        /// MatchWriterGroup. The connection itself is still found by name, which the connection
        /// match pass may have filled in. A missing connection is reported as BadNotFound,
        /// replacing the code FindConnection gave.
        /// </summary>
        private void MatchWriterGroup(
            PubSubConfiguration2DataType conf,
            PubSubConfigurationRefDataType r,
            out StatusCode code,
            out NodeId nodeId,
            out PubSubConfigurationValueDataType value)
        {
            var con = FindConnection(conf, r, out code, out var conCon);

            if (con == null)
            {
                code = new StatusCode(StatusCodes.BadNotFound,
                    "The connection was not found.");
                nodeId = NodeId.Null;
                value = null;
                return;
            }

            if (r.GroupIndex >= conCon.WriterGroups.Count)
            {
                code = new StatusCode(StatusCodes.BadInvalidArgument,
                    $"GroupIndex exceeds WriterGroups count.");
                nodeId = NodeId.Null;
                value = null;
                return;
            }

            var gr = conCon.WriterGroups[(int)r.GroupIndex];
            var group = con.MatchWriterGroup(gr);

            if (group == null)
            {
                code = new StatusCode(StatusCodes.BadNoMatch,
                    "The writer group was not match.");
                nodeId = NodeId.Null;
                value = null;
                return;
            }

            code = StatusCodes.Good;
            nodeId = group.NodeId;
            // The reply carries the live name and WriterGroupId, so the client learns the
            // identifiers the server uses.
            value = new PubSubConfigurationValueDataType
            {
                ConfigurationElement = r,
                Name = group.Name,
                Identifier = group.WriterGroupId,
            };
        }

        /// <summary>
        /// Reader group removal. Unlike the writer group form it returns bare codes without
        /// diagnostic text.
        /// </summary>
        private StatusCode RemoveReaderGroup(
            PubSubConfiguration2DataType conf,
            PubSubConfigurationRefDataType r)
        {
            var con = FindConnection(conf, r, out var code, out var conCon);

            if (con == null)
            {
                return code;
            }

            if (r.GroupIndex >= conCon.ReaderGroups.Count)
            {
                return StatusCodes.BadInvalidArgument;
            }

            var gr = conCon.ReaderGroups[(int)r.GroupIndex];

            if (con.RemoveReaderGroup(gr.Name))
            {
                m_readerGroupCount--;
                return StatusCodes.Good;
            }

            return StatusCodes.BadNoMatch;
        }

        /// <summary>
        /// Adds a reader group the way writer groups are added. Reader groups have no numeric id in
        /// the reply, so a value is returned only when the stored name differs from the requested
        /// one.
        /// </summary>
        private void AddReaderGroup(
            PubSubConfiguration2DataType conf,
            PubSubConfigurationRefDataType r,
            out StatusCode code,
            out NodeId nodeId,
            out PubSubConfigurationValueDataType value)
        {
            nodeId = NodeId.Null;
            value = null;

            if (IsMaxReached(m_readerGroupCount, PubSubCapablities.MaxReaderGroups))
            {
                code = StatusCodes.BadResourceUnavailable;
                return;
            }

            var con = FindConnection(conf, r, out code, out var conCon);

            if (con == null)
            {
                return;
            }

            if (r.GroupIndex >= conCon.ReaderGroups.Count)
            {
                code = new StatusCode(StatusCodes.BadInvalidArgument,
                    $"GroupIndex exceeds ReaderGroups count.");
                return;
            }

            var gr = conCon.ReaderGroups[(int)r.GroupIndex];
            var group = con.AddReaderGroup(gr, out code);

            if (group != null)
            {
                m_readerGroupCount++;
                code = StatusCodes.Good;
                nodeId = group.NodeId;

                if (gr.Name != group.Name)
                {
                    value = new PubSubConfigurationValueDataType {
                        ConfigurationElement = r,
                        Name = group.Name
                    };
                }
            }
        }

        /// <summary>
        /// In-place update only, as for writer groups.
        /// </summary>
        private void ModifyReaderGroup(
            PubSubConfiguration2DataType conf,
            PubSubConfigurationRefDataType r,
            out StatusCode code,
            out NodeId nodeId)
        {
            var group = FindReaderGroup(conf, r, out code, out var cong);

            if (group != null)
            {
                code = group.Update(cong);
                nodeId = group.NodeId;
            }
            else
            {
                nodeId = NodeId.Null;
            }
        }

        private void EnterConfiguringStateReaderGroup(
            PubSubConfiguration2DataType conf,
            PubSubConfigurationRefDataType r)
        {
            var group = FindReaderGroup(conf, r, out var _, out var _);
            group?.EnterConfiguringState();
        }

        private void LeaveConfiguringStateReaderGroup(
            PubSubConfiguration2DataType conf,
            PubSubConfigurationRefDataType r)
        {
            var group = FindReaderGroup(conf, r, out var _, out var _);
            group?.LeaveConfiguringState();
        }

        /// <summary>
        /// Reader group counterpart of MatchWriterGroup. The reply carries the name only.
        /// </summary>
        private void MatchReaderGroup(
            PubSubConfiguration2DataType conf,
            PubSubConfigurationRefDataType r,
            out StatusCode code,
            out NodeId nodeId,
            out PubSubConfigurationValueDataType value)
        {
            var con = FindConnection(conf, r, out code, out var conCon);

            if (con == null)
            {
                code = new StatusCode(StatusCodes.BadNotFound,
                    "The connection was not found.");
                nodeId = NodeId.Null;
                value = null;
                return;
            }

            if (r.GroupIndex >= conCon.ReaderGroups.Count)
            {
                code = new StatusCode(StatusCodes.BadInvalidArgument,
                    $"GroupIndex exceeds ReaderGroups count.");
                nodeId = NodeId.Null;
                value = null;
                return;
            }

            var gr = conCon.ReaderGroups[(int)r.GroupIndex];
            var group = con.MatchReaderGroup(gr);

            if (group == null)
            {
                code = new StatusCode(StatusCodes.BadNoMatch,
                    "The reader group was not match.");
                nodeId = NodeId.Null;
                value = null;
                return;
            }

            code = StatusCodes.Good;
            nodeId = group.NodeId;
            value = new PubSubConfigurationValueDataType
            {
                ConfigurationElement = r,
                Name = group.Name,
            };
        }

        /// <summary>
        /// Removes the live connection named at ConnectionIndex. The name is compared as it is, so
        /// a null name matches only a live connection without a name. Returns bare
        /// BadInvalidArgument or BadNoMatch codes.
        /// </summary>
        private StatusCode RemoveConnection(
            PubSubConfiguration2DataType conf,
            PubSubConfigurationRefDataType r)
        {
            if (r.ConnectionIndex >= conf.Connections.Count)
            {
                return StatusCodes.BadInvalidArgument;
            }

            var co = conf.Connections[(int)r.ConnectionIndex];

            // Uses the name-based RemoveConnection, which also raises CollectionChanged and
            // disposes the connection.
            if (RemoveConnection(co.Name))
            {
                m_pubSubConnectionCount--;
                return StatusCodes.Good;
            }

            return StatusCodes.BadNoMatch;
        }

        /// <summary>
        /// Creates a connection from the referenced configuration after the limit and index checks.
        /// FindConnection is reused as a duplicate check, so when the configured name is null and
        /// the match flag is set, an existing connection with matching settings also counts as a
        /// duplicate. Exceptions from the connection model come back as their status code.
        /// </summary>
        private void AddConnection(
            PubSubConfiguration2DataType conf,
            PubSubConfigurationRefDataType r,
            out StatusCode code,
            out NodeId nodeId,
            out PubSubConfigurationValueDataType value)
        {
            nodeId = NodeId.Null;
            value = null;

            if (IsMaxReached(m_pubSubConnectionCount, PubSubCapablities.MaxPubSubConnections))
            {
                code = StatusCodes.BadResourceUnavailable;
                return;
            }

            if (r.ConnectionIndex >= conf.Connections.Count)
            {
                code = new StatusCode(StatusCodes.BadInvalidArgument,
                    $"ConnectionIndex exceeds Connections count.");
                return;
            }

            var co = conf.Connections[(int)r.ConnectionIndex];
            PubSubConnectionDataType conCon;

            // A successful lookup here means the connection already exists. The failure code of an
            // unsuccessful lookup is overwritten once the add succeeds.
            if (FindConnection(conf, r, out code, out conCon) != null)
            {
                code = new StatusCode(StatusCodes.BadBrowseNameDuplicated,
                     $"A connection with the name {co.Name} already exists.");
                return;
            }

            try
            {
                // The internal AddConnection also raises CollectionChanged for the new connection.
                var con = AddConnection(co);

                if (con != null)
                {
                    m_pubSubConnectionCount++;
                    code = StatusCodes.Good;
                    nodeId = con.NodeId;

                    // return the name
                    // the name is generated by the server (the user can request it)
                    if (co.Name != con.Name)
                    {
                        value = new PubSubConfigurationValueDataType {
                            ConfigurationElement = r,
                            Name = con.Name,
                        };
                    }
                }
            }
            catch (StatusException e)
            {
                code = e.StatusCode;
            }
        }

        /// <summary>
        /// In-place update of a live connection found by name or by match, with no re-add fallback.
        /// </summary>
        private void ModifyConnection(
            PubSubConfiguration2DataType conf,
            PubSubConfigurationRefDataType r,
            out StatusCode code,
            out NodeId nodeId)
        {
            var con = FindConnection(conf, r, out code, out var cong);

            if (con != null)
            {
                code = con.Update(cong);
                nodeId = con.NodeId;
            }
            else
            {
                nodeId = NodeId.Null;
            }
        }

        private void EnterConfiguringStateConnection(
            PubSubConfiguration2DataType conf,
            PubSubConfigurationRefDataType r)
        {
            var con = FindConnection(conf, r, out var _, out var _);
            con?.EnterConfiguringState();
        }

        private void LeaveConfiguringStateConnection(
            PubSubConfiguration2DataType conf,
            PubSubConfigurationRefDataType r)
        {
            var con = FindConnection(conf, r, out var _, out var _);
            con?.LeaveConfiguringState();
        }

        /// <summary>
        /// Removes the data set named at ElementIndex of the document's published data sets. The
        /// count drops only when the folder returns a good code.
        /// </summary>
        private StatusCode RemovePublishedDataSet(
            PubSubConfiguration2DataType conf,
            PubSubConfigurationRefDataType r)
        {
            if (r.ElementIndex >= conf.PublishedDataSets.Count)
            {
                return StatusCodes.BadInvalidArgument;
            }

            var ds = conf.PublishedDataSets[(int)r.ElementIndex];
            var code = RemovePublishedDataSet(ds.Name);
            if (code.IsGood())
            {
                m_publishedDataSetCount--;
            }
            return code;
        }

        /// <summary>
        /// Adds a published data set after the limit, index, name and field-count checks. A null
        /// result from the folder is reported as BadBrowseNameDuplicated.
        /// </summary>
        private void AddPublishedDataSet(
            PubSubConfigurationDataType conf,
            PubSubConfigurationRefDataType r,
            out StatusCode code,
            out NodeId nodeId,
            out PubSubConfigurationValueDataType value)
        {
            nodeId = NodeId.Null;
            value = null;

            if (IsMaxReached(m_publishedDataSetCount, PubSubCapablities.MaxPublishedDataSets))
            {
                code = StatusCodes.BadResourceUnavailable;
                return;
            }

            if (r.ElementIndex >= conf.PublishedDataSets.Count)
            {
                code = new StatusCode(StatusCodes.BadInvalidArgument,
                    $"ElementIndex exceeds PublishedDataSets count.");
                return;
            }

            var ds = conf.PublishedDataSets[(int)r.ElementIndex];

            if (string.IsNullOrEmpty(ds.Name))
            {
                code = new StatusCode(StatusCodes.BadInvalidArgument,
                    $"The published data set has no name.");
                return;
            }

            // The field limit applies only when it is above zero, since 0 means unlimited. For
            // example, 20 fields against a limit of 16 are refused.
            if (PubSubCapablities.MaxFieldsPerDataSet > 0 &&
                ds.DataSetMetaData.Fields.Count > PubSubCapablities.MaxFieldsPerDataSet)
            {
                code = StatusCodes.BadResourceUnavailable;
                return;
            }

            PublishedDataSetModel node;

            try
            {
                node = AddPublishedDataSet(ds);
            }
            catch (StatusException e)
            {
                code = e.StatusCode;
                return;
            }

            if (node != null)
            {
                m_publishedDataSetCount++;
                code = StatusCodes.Good;
                nodeId = node.NodeId;
            }
            else
            {
                code = new StatusCode(StatusCodes.BadBrowseNameDuplicated,
                     $"A data set with the name {ds.Name} already exists.");
            }
        }

        /// <summary>
        /// Updates an existing data set found by name. When Update refuses with
        /// BadRequestNotAllowed, the old node is released and the data set is removed and added
        /// again. The live name is returned so ModifyElementsInternal can rebuild the writers that
        /// publish this data set.
        /// </summary>
        private void ModifyPublishedDataSet(
            PubSubConfigurationDataType conf,
            PubSubConfigurationRefDataType r,
            out StatusCode code,
            out NodeId nodeId,
            out string name)
        {
            name = null;
            nodeId = NodeId.Null;

            if (r.ElementIndex >= conf.PublishedDataSets.Count)
            {
                code = new StatusCode(StatusCodes.BadInvalidArgument,
                    $"ElementIndex exceeds PublishedDataSets count.");
                return;
            }

            var ds = conf.PublishedDataSets[(int)r.ElementIndex];
            var node = PublishedDataSets.FindPublishedDataSet(ds.Name);

            if (node != null)
            {
                nodeId = node.NodeId;
                name = node.Name;
                code = node.Update(ds);

                // remove and re-add
                if (code.Code == StatusCodes.BadRequestNotAllowed)
                {
                    // Release is called on the old node before the folder removes it by name and
                    // adds the new one.
                    node.Release();
                    RemoveAndReaddPublishedDataSet(ds, out code, out nodeId);
                }
            }
            else
            {
                code = new StatusCode(StatusCodes.BadNoMatch,
                    $"A data set with the name {ds.Name} was not found.");
            }
        }

        /// <summary>
        /// A failed removal throws InvalidOperationException. A null result from the re-add becomes
        /// the generic Bad code.
        /// </summary>
        private void RemoveAndReaddPublishedDataSet(
            PublishedDataSetDataType dataSet,
            out StatusCode code,
            out NodeId nodeId)
        {
            nodeId = null;

            if (RemovePublishedDataSet(dataSet.Name) == StatusCodes.Good)
            {
                try
                {
                    var pds = AddPublishedDataSet(dataSet);

                    if (pds != null)
                    {
                        code = StatusCodes.Good;
                        nodeId = pds.NodeId;
                    }
                    else
                    {
                        code = StatusCodes.Bad;
                    }
                }
                catch (StatusException e)
                {
                    code = e.StatusCode;
                }
            }
            else
            {
                throw new InvalidOperationException("Cannot remove PublishedDataSet " + dataSet.Name);
            }
        }

        /// <summary>
        /// Walks the folder tree depth-first and flattens every published data set into one
        /// collection, in folder enumeration order. The folder structure itself is not recorded.
        /// </summary>
        private static void CollectPublishedDataSets(
            PublishedDataSetDataTypeCollection publishedDataSets, DataSetFolderModel folder, PubSubDataTypeFlags flags)
        {
            foreach (var child in folder)
            {
                if (child is DataSetFolderModel f)
                {
                    CollectPublishedDataSets(publishedDataSets, f, flags);
                }
                else if (child is PublishedDataSetModel p)
                {
                    var ds = p.ToDataType(flags);
                    publishedDataSets.Add(ds);
                }
            }
        }

        /// <summary>
        /// Flattens nested security group folders the same way, and returns nothing for a missing
        /// folder.
        /// </summary>
        private static void CollectSecurityGroups(
            SecurityGroupDataTypeCollection securityGroups, SecurityGroupFolderModel folder, PubSubDataTypeFlags flags)
        {
            if (folder == null)
            {
                // server does not support SKS
                return;
            }

            foreach (var child in folder)
            {
                if (child is SecurityGroupFolderModel f)
                {
                    CollectSecurityGroups(securityGroups, f, flags);
                }
                else if (child is SecurityGroupModel g)
                {
                    var dt = g.ToDataType(flags);
                    securityGroups.Add(dt);
                }
            }
        }

        /// <summary>
        /// Security group changes require the well-known SecurityKeyServerAdmin role among the
        /// caller's roles. A null role list counts as not having it.
        /// </summary>
        private StatusCode RemoveSecurityGroup(
            PubSubConfiguration2DataType conf,
            PubSubConfigurationRefDataType r,
            NodeId[] roles)
        {
            if (roles == null || !roles.Contains(ObjectIds.WellKnownRole_SecurityKeyServerAdmin))
            {
                return new StatusCode(StatusCodes.BadUserAccessDenied,
                    "The well-known role SecurityKeyServerAdminis is required to change the security group configuration");
            }

            if (r.ElementIndex >= conf.SecurityGroups.Count)
            {
                return new StatusCode(StatusCodes.BadInvalidArgument,
                    $"The ElementIndex exceeds the SecurityGroups count.");
            }

            var sg = conf.SecurityGroups[(int)r.ElementIndex];
            var code = RemoveSecurityGroup(sg.Name);
            if (code.IsGood())
            {
                m_securityGroupCount--;
            }
            return code;
        }

        /// <summary>
        /// Checks run in this order: role, limit, index, then name and id, and both the name and
        /// SecurityGroupId must be non-empty. A null result from the folder is reported as a
        /// duplicate name or id. A server without a security group folder ends in BadNotSupported
        /// through the caught exception.
        /// </summary>
        private void AddSecurityGroup(
            PubSubConfiguration2DataType conf,
            PubSubConfigurationRefDataType r,
            NodeId[] roles,
            out StatusCode code,
            out NodeId nodeId,
            out PubSubConfigurationValueDataType value)
        {
            nodeId = NodeId.Null;
            value = null;

            if (roles == null || !roles.Contains(ObjectIds.WellKnownRole_SecurityKeyServerAdmin))
            {
                code = new StatusCode(StatusCodes.BadUserAccessDenied,
                    "The well-known role SecurityKeyServerAdminis is required to change the security group configuration");
                return;
            }

            if (IsMaxReached(m_securityGroupCount, PubSubCapablities.MaxSecurityGroups))
            {
                code = StatusCodes.BadResourceUnavailable;
                return;
            }

            if (r.ElementIndex >= conf.SecurityGroups.Count)
            {
                code = new StatusCode(StatusCodes.BadInvalidArgument,
                    $"ElementIndex exceeds SecurityGroups count.");
                return;
            }

            var sg = conf.SecurityGroups[(int)r.ElementIndex];

            if (string.IsNullOrEmpty(sg.Name) || string.IsNullOrEmpty(sg.SecurityGroupId))
            {
                code = new StatusCode(StatusCodes.BadInvalidArgument,
                    $"The security group has no name.");
                return;
            }

            SecurityGroupModel node;

            try
            {
                node = AddSecurityGroup(sg);
            }
            catch (StatusException e)
            {
                code = e.StatusCode;
                return;
            }

            if (node != null)
            {
                m_securityGroupCount++;
                code = StatusCodes.Good;
                nodeId = node.NodeId;
            }
            else
            {
                code = new StatusCode(StatusCodes.BadBrowseNameDuplicated,
                     $"A security group with the same name or id already exists.");
            }
        }

        /// <summary>
        /// Finds the live group by name and updates it, falling back to remove and re-add on
        /// BadRequestNotAllowed. The support check comes after the role and index checks, so a
        /// caller without the role sees BadUserAccessDenied even on a server without security
        /// groups.
        /// </summary>
        private void ModifySecurityGroup(
            PubSubConfiguration2DataType conf,
            PubSubConfigurationRefDataType r,
            NodeId[] roles,
            out StatusCode code,
            out NodeId nodeId,
            out string name)
        {
            name = null;
            nodeId = NodeId.Null;

            if (roles == null || !roles.Contains(ObjectIds.WellKnownRole_SecurityKeyServerAdmin))
            {
                code = new StatusCode(StatusCodes.BadUserAccessDenied,
                    "The well-known role SecurityKeyServerAdminis is required to change the security group configuration");
                return;
            }

            if (r.ElementIndex >= conf.SecurityGroups.Count)
            {
                code = new StatusCode(StatusCodes.BadInvalidArgument,
                    $"ElementIndex exceeds SecurityGroups count.");
                return;
            }

            var sg = conf.SecurityGroups[(int)r.ElementIndex];

            if (this.SecurityGroups == null)
            {
                code = new StatusCode(StatusCodes.BadNotSupported,
                    $"SecurityGroups are not supported by this server.");
                return;
            }

            // Modify finds groups by name, while GetSecurityGroup and the selector find them by
            // id.
            var node = this.SecurityGroups.FindSecurityGroupByName(sg.Name);

            if (node != null)
            {
                nodeId = node.NodeId;
                name = node.Name;
                code = node.Update(sg);

                if (code.Code == StatusCodes.BadRequestNotAllowed)
                {
                    RemoveAndReaddSecurityGroup(sg, out code, out nodeId);
                }
            }
            else
            {
                code = new StatusCode(StatusCodes.BadNoMatch,
                    $"Security group with the name '{sg.Name}' was not found.");
            }
        }

        /// <summary>
        /// Same contract as the other re-add helpers: the removal must succeed or
        /// InvalidOperationException is thrown, and a null add result becomes Bad.
        /// </summary>
        private void RemoveAndReaddSecurityGroup(SecurityGroupDataType securityGroup, out StatusCode code, out NodeId nodeId)
        {
            nodeId = null;

            if (RemoveSecurityGroup(securityGroup.Name) == StatusCodes.Good)
            {
                try
                {
                    var g = AddSecurityGroup(securityGroup);

                    if (g != null)
                    {
                        code = StatusCodes.Good;
                        nodeId = g.NodeId;
                    }
                    else
                    {
                        code = StatusCodes.Bad;
                    }
                }
                catch (StatusException e)
                {
                    code = e.StatusCode;
                }
            }
            else
            {
                throw new InvalidOperationException("Cannot remove SecurityGroup " + securityGroup.Name);
            }
        }

        /// <summary>
        /// Resolves data sets by name for IDataSetLocator users: published ones from the folder
        /// model, subscribed ones from the SubscribedDataSets folder.
        /// </summary>
        IPublishedDataSet IDataSetLocator.FindPublishedDataSet(string name)
        {
            return PublishedDataSets.FindPublishedDataSet(name);
        }

        ISubscribedDataSet IDataSetLocator.FindSubscribedDataSet(string name)
        {
            return this.SubscribedDataSets.FindSubscribedDataSet(name);
        }

        /// <summary>
        /// Activation loads and applies the stored configuration.
        /// </summary>
        void IActivatableModel.ActivateModel(RequestContext context)
        {
            LoadConfiguration();
        }

        /// <summary>
        /// Deactivation writes the current model back even when nothing changed and even if the
        /// last update partly failed.
        /// </summary>
        void IActivatableModel.DeactivateModel()
        {
            SaveConfiguration();
        }
        #endregion

        #region Private Members
        /// <summary>
        /// True when a limit is set and the count has reached it, while a null or zero limit means
        /// unlimited. A count of 4 against a limit of 4 gives true, and a count of 4 against a
        /// limit of 0 gives false.
        /// </summary>
        private static bool IsMaxReached(UInt32 currentCount, UInt32? maxCount)
        {
            unchecked
            {
                return maxCount != null && maxCount != 0 && currentCount >= maxCount;
            }
        }

        private static bool IsMaxReached(UInt32 currentCount, UInt32 maxCount)
        {
            unchecked
            {
                return maxCount != 0 && currentCount >= maxCount;
            }
        }

        /// <summary>
        /// Comparing Int32 with UInt32 promotes both to long, so a negative count never reaches a
        /// limit.
        /// </summary>
        private static bool IsMaxReached(Int32 currentCount, UInt32 maxCount)
        {
            unchecked
            {
                return maxCount != 0 && currentCount >= maxCount;
            }
        }
        #endregion

        /// <summary>
        /// Disposes the security group folder if present, the status object and every connection,
        /// then empties the list.
        /// </summary>
        public void Dispose()
        {
            // SecurityGroups is null when the provider does not support security groups.
            SecurityGroups?.Dispose();

            Status.Dispose();

            // Connections are disposed without CollectionChanged events, unlike in
            // RemoveConnection.
            foreach (var c in m_connections) c.Dispose();

            m_connections.Clear();
        }

        #region Method Methods
        /// <summary>
        /// The AddConnection and RemoveConnection methods are not offered through method calls.
        /// They always answer BadNotSupported, and ConnectionId is null.
        /// </summary>
        public StatusCode AddConnection(
            RequestContext context,
            PublishSubscribeModel model,
            PubSubConnectionDataType Configuration,
            out NodeId ConnectionId)
        {
            ConnectionId = null;
            return StatusCodes.BadNotSupported;
        }

        public StatusCode RemoveConnection(
            RequestContext context,
            PublishSubscribeModel model,
            NodeId ConnectionId)
        {
            return StatusCodes.BadNotSupported;
        }

        /// <summary>
        /// Looks a security group up by its id, not its name. An empty id throws a method argument
        /// error with BadOutOfRange, a server without security groups throws BadNotSupported, and
        /// an unknown id returns BadNotFound with a null node id.
        /// </summary>
        public StatusCode GetSecurityGroup(
            RequestContext context,
            PubSubKeyServiceModel model,
            string SecurityGroupId,
            out NodeId SecurityGroupNodeId)
        {
            if (string.IsNullOrEmpty(SecurityGroupId))
            {
                throw new MethodCallArgumentException("SecurityGroupId", StatusCodes.BadOutOfRange);
            }

            if (SecurityGroups == null)
            {
                throw new StatusException(StatusCodes.BadNotSupported);
            }

            var sg = SecurityGroups.FindSecurityGroupById(SecurityGroupId);

            if (sg == null)
            {
                SecurityGroupNodeId = null;
                return StatusCodes.BadNotFound;
            }

            SecurityGroupNodeId = sg.NodeId;
            return StatusCodes.Good;
        }

        /// <summary>
        /// Returns the current and following keys of a local security group. It needs an encrypted
        /// session, an existing group with keys, role permission when the group restricts it, and a
        /// key valid at the present time. Every failure sets all out values to null or zero before
        /// returning its code.
        /// </summary>
        public StatusCode GetSecurityKeys(
            RequestContext context,
            PubSubKeyServiceModel model,
            string SecurityGroupId,
            UInt32 StartingTokenId,
            UInt32 RequestedKeyCount,
            out string SecurityPolicyUri,
            out UInt32 FirstTokenId,
            out Byte[][] Keys,
            out Double TimeToNextKey,
            out Double KeyLifetime)
        {
            if (string.IsNullOrEmpty(SecurityGroupId))
            {
                throw new MethodCallArgumentException("SecurityGroupId", "The argument may not be null or empty.");
            }

            if (SecurityGroups == null)
            {
                throw new StatusException(StatusCodes.BadNotSupported);
            }

            // Sign-only and unsecured sessions are both refused with BadSecurityModeInsufficient.
            // The argument and folder checks above run first and throw.
            if (context.SecurityMode != MessageSecurityMode.SignAndEncrypt)
            {
                SecurityPolicyUri = null;
                FirstTokenId = 0u;
                Keys = null;
                TimeToNextKey = 0u;
                KeyLifetime = 0u;

                return new StatusCode(StatusCodes.BadSecurityModeInsufficient,
                    "Encryption is required for this Method.");
            }

            var sg = SecurityGroups.FindSecurityGroupById(SecurityGroupId);

            if (sg == null)
            {
                SecurityPolicyUri = null;
                FirstTokenId = 0u;
                Keys = null;
                TimeToNextKey = 0u;
                KeyLifetime = 0u;

                return new StatusCode(StatusCodes.BadNotFound, "The security group with the ID '" + SecurityGroupId + "' is unknown.");
            }

            // An empty or null permission list places no restriction. A non-empty list needs at
            // least one entry with Call permission for a role the caller holds.
            if (sg.RolePermissions != null)
            {
                // The session's role ids are turned into role node ids by the server and put into
                // a set for the lookup below.
                var roles = context.Server.GetRoleNodeIds(context.RoleIds);
                var set = new HashSet<NodeId>(roles);

                if (sg.RolePermissions.Any() && !sg.RolePermissions.Any(p =>
                    p.Permissions.HasFlag(PermissionTypeDataType.Call) &&
                    set.Contains(p.RoleId)))
                {
                    SecurityPolicyUri = null;
                    FirstTokenId = 0u;
                    Keys = null;
                    TimeToNextKey = 0u;
                    KeyLifetime = 0u;

                    return new StatusCode(StatusCodes.BadUserAccessDenied);
                }
            }

            // One timestamp is used both to choose the current key and to compute TimeToNextKey,
            // so the two agree.
            var now = DateTime.UtcNow;
            var keys = sg.Keys;

            if (keys == null || keys.Length == 0)
            {
                SecurityPolicyUri = null;
                FirstTokenId = 0u;
                Keys = null;
                TimeToNextKey = 0u;
                KeyLifetime = 0u;

                return new StatusCode(StatusCodes.BadNoDataAvailable, "No keys were found.");
            }

            // The current key is the first one whose validity window contains the present time,
            // and both ends of the window count.
            var currentKey = keys.Where(k => k.ValidFrom <= now && k.ValidTo >= now).FirstOrDefault();

            if (currentKey == null)
            {
                SecurityPolicyUri = null;
                FirstTokenId = 0u;
                Keys = null;
                TimeToNextKey = 0u;
                KeyLifetime = 0u;

                return new StatusCode(StatusCodes.BadNoDataAvailable, "No current key was found.");
            }

            UInt32 firstTokenId;

            // A starting token of 0 starts at the current key, a known token starts at that token,
            // and an unknown token starts at the first key in the list.
            if (StartingTokenId != 0u)
            {
                if (!keys.Any(k => k.SecurityTokenId == StartingTokenId))
                {
                    // if the StartingTokenId is not part of the list,
                    // then the oldest key is returned.
                    firstTokenId = keys.First().SecurityTokenId;
                }
                else
                {
                    firstTokenId = StartingTokenId;
                }
            }
            else
            {
                // return the current key
                firstTokenId = currentKey.SecurityTokenId;
            }

            // Clamps the request to between 1 and Int32.MaxValue: 0 asks for 1 key, 5 for 5, and
            // UInt32.MaxValue for Int32.MaxValue. Take then stops early if fewer keys follow the
            // start.
            var keyCount = (int)Math.Max(1u, Math.Min(Int32.MaxValue, RequestedKeyCount));

            SecurityPolicyUri = sg.SecurityPolicyUri;
            FirstTokenId = firstTokenId;
            // Keys are taken in list order from the first token onward. With tokens 4, 5, 6 and 7,
            // a start of 5 and a count of 2 give the keys of tokens 5 and 6.
            Keys = keys
                .SkipWhile(k => k.SecurityTokenId != firstTokenId)
                .Take(keyCount)
                .Select(k => k.KeyData)
                .ToArray();
            KeyLifetime = sg.KeyLifetime;
            // Milliseconds until the current key expires, so a key valid until 30 seconds from now
            // gives about 30000.
            TimeToNextKey = (currentKey.ValidTo - now).TotalMilliseconds;

            return StatusCodes.Good;
        }

        /// <summary>
        /// Accepts keys pushed by a key server and hands them to the push manager, which decides
        /// the result. The group is identified by the group id together with the calling client's
        /// ApplicationUri, so two clients pushing the same id fill different groups.
        /// </summary>
        public StatusCode SetSecurityKeys(
            RequestContext context,
            PublishSubscribeModel model,
            string SecurityGroupId,
            string SecurityPolicyUri,
            UInt32 CurrentTokenId,
            Byte[] CurrentKey,
            Byte[][] FutureKeys,
            Double TimeToNextKey,
            Double KeyLifetime)
        {
            // The security mode is checked before the arguments, so an unencrypted caller gets
            // BadSecurityModeInsufficient even with empty arguments.
            if (context.SecurityMode != MessageSecurityMode.SignAndEncrypt)
            {
                return StatusCodes.BadSecurityModeInsufficient;
            }

            if (string.IsNullOrEmpty(SecurityGroupId))
            {
                throw new MethodCallArgumentException("SecurityGroupId", "The security group may not be null or empty.");
            }

            if (string.IsNullOrEmpty(SecurityPolicyUri))
            {
                throw new MethodCallArgumentException("SecurityPolicyUri", "The security policy may not be null or empty.");
            }

            // The ApplicationUri comes from the client description of the calling session.
            var uri = context.Session.SessionDiagnostics.SessionDiagnostics.ClientDescription.ApplicationUri;
            var sgId = new AbsoluteSecurityGroupId(SecurityGroupId, uri);

            return m_pushSecurityGroupManager.
                Push(sgId, SecurityPolicyUri, CurrentTokenId, CurrentKey, FutureKeys, TimeToNextKey, KeyLifetime);
        }
        #endregion

        #region Configuration Elements
        /// <summary>
        /// Runs the match operations for connections, then reader groups, then writer groups. On
        /// success the matched live name is written into the request document, so later passes that
        /// look elements up by name reach the matched element. The return value tells whether
        /// anything matched.
        /// </summary>
        private bool MatchElements(
            PubSubConfiguration2DataType conf,
            PubSubConfigurationRefDataType[] references,
            int count,
            PubSubConfigurationChangeResult ret)
        {
            var matched = false;

            // Each kind gets a full pass of its own, so all connections are matched before any
            // group lookup depends on their names.
            for (int ii = 0; ii < count; ii++)
            {
                var r = references[ii];

                if (IsRef(r, PubSubConfigurationRefMask.ReferenceConnection) && IsOp(r, PubSubConfigurationRefMask.ElementMatch))
                {
                    MatchConnection(conf, r, out var code, out var nodeId, out var value);
                    ret.ReferencesResults[ii] = code;
                    ret.ConfigurationObjects[ii] = nodeId;
                    ret.ConfigurationValues[ii] = value;
                    TracePubSubConfiguration("Match", "connection", ii, code, value?.Name);

                    if (code.IsGood())
                    {
                        // Changes the caller's document: a nameless connection now carries the
                        // live name.
                        conf.Connections[(int)r.ConnectionIndex].Name = value.Name;
                        matched = true;
                    }
                }
            }

            for (int ii = 0; ii < count; ii++)
            {
                var r = references[ii];

                if (IsRef(r, PubSubConfigurationRefMask.ReferenceReaderGroup) && IsOp(r, PubSubConfigurationRefMask.ElementMatch))
                {
                    MatchReaderGroup(conf, r, out var code, out var nodeId, out var value);
                    ret.ReferencesResults[ii] = code;
                    ret.ConfigurationObjects[ii] = nodeId;
                    ret.ConfigurationValues[ii] = value;
                    TracePubSubConfiguration("Match", "reader group", ii, code, value?.Name);

                    if (code.IsGood())
                    {
                        conf.Connections[(int)r.ConnectionIndex].ReaderGroups[(int)r.GroupIndex].Name = value.Name;
                        matched = true;
                    }
                }
            }

            for (int ii = 0; ii < count; ii++)
            {
                var r = references[ii];

                if (IsRef(r, PubSubConfigurationRefMask.ReferenceWriterGroup) && IsOp(r, PubSubConfigurationRefMask.ElementMatch))
                {
                    MatchWriterGroup(conf, r, out var code, out var nodeId, out var value);
                    ret.ReferencesResults[ii] = code;
                    ret.ConfigurationObjects[ii] = nodeId;
                    ret.ConfigurationValues[ii] = value;
                    TracePubSubConfiguration("Match", "writer group", ii, code, value?.Name);

                    if (code.IsGood())
                    {
                        conf.Connections[(int)r.ConnectionIndex].WriterGroups[(int)r.GroupIndex].Name = value.Name;
                        matched = true;
                    }
                }
            }

            return matched;
        }

        /// <summary>
        /// Processes removals from the leaves up: writers, readers, writer groups, reader groups,
        /// connections, published data sets, then security groups. Each kind has its own loop over
        /// all references, so the order of references in the request never changes the order of
        /// kinds.
        /// </summary>
        private bool RemoveElements(
            PubSubConfiguration2DataType conf,
            PubSubConfigurationRefDataType[] references,
            int count,
            NodeId[] roles,
            PubSubConfigurationChangeResult ret)
        {
            var changesApplied = false;

            for (int ii = 0; ii < count; ii++)
            {
                var r = references[ii];

                if (IsRef(r, PubSubConfigurationRefMask.ReferenceWriter) && IsOp(r, PubSubConfigurationRefMask.ElementRemove))
                {
                    var code = RemoveWriter(conf, r);
                    ret.ReferencesResults[ii] = code;
                    changesApplied |= code.IsGood();
                    TracePubSubConfiguration("Remove", conf, references, ii, code);
                }
            }

            for (int ii = 0; ii < count; ii++)
            {
                var r = references[ii];

                if (IsRef(r, PubSubConfigurationRefMask.ReferenceReader) && IsOp(r, PubSubConfigurationRefMask.ElementRemove))
                {
                    var code = RemoveReader(conf, r);
                    ret.ReferencesResults[ii] = code;
                    changesApplied |= code.IsGood();
                    TracePubSubConfiguration("Remove", conf, references, ii, code);
                }
            }

            for (int ii = 0; ii < count; ii++)
            {
                var r = references[ii];

                if (IsRef(r, PubSubConfigurationRefMask.ReferenceWriterGroup) && IsOp(r, PubSubConfigurationRefMask.ElementRemove))
                {
                    var code = RemoveWriterGroup(conf, r);
                    ret.ReferencesResults[ii] = code;
                    changesApplied |= code.IsGood();
                    TracePubSubConfiguration("Remove", conf, references, ii, code);
                }
            }

            for (int ii = 0; ii < count; ii++)
            {
                var r = references[ii];

                if (IsRef(r, PubSubConfigurationRefMask.ReferenceReaderGroup) && IsOp(r, PubSubConfigurationRefMask.ElementRemove))
                {
                    var code = RemoveReaderGroup(conf, r);
                    ret.ReferencesResults[ii] = code;
                    changesApplied |= code.IsGood();
                    TracePubSubConfiguration("Remove", conf, references, ii, code);
                }
            }

            for (int ii = 0; ii < count; ii++)
            {
                var r = references[ii];

                if (IsRef(r, PubSubConfigurationRefMask.ReferenceConnection) && IsOp(r, PubSubConfigurationRefMask.ElementRemove))
                {
                    var code = RemoveConnection(conf, r);
                    ret.ReferencesResults[ii] = code;
                    changesApplied |= code.IsGood();
                    TracePubSubConfiguration("Remove", conf, references, ii, code);
                }
            }

            for (int ii = 0; ii < count; ii++)
            {
                var r = references[ii];

                if (IsRef(r, PubSubConfigurationRefMask.ReferencePubDataset) && IsOp(r, PubSubConfigurationRefMask.ElementRemove))
                {
                    var code = RemovePublishedDataSet(conf, r);
                    ret.ReferencesResults[ii] = code;
                    changesApplied |= code.IsGood();
                    TracePubSubConfiguration("Remove", conf, references, ii, code);
                }
            }

            for (int ii = 0; ii < count; ii++)
            {
                var r = references[ii];

                if (IsRef(r, PubSubConfigurationRefMask.ReferenceSecurityGroup) && IsOp(r, PubSubConfigurationRefMask.ElementRemove))
                {
                    var code = RemoveSecurityGroup(conf, r, roles);
                    ret.ReferencesResults[ii] = code;
                    changesApplied |= code.IsGood();
                    TracePubSubConfiguration("Remove", conf, references, ii, code);
                }
            }

            return changesApplied;
        }

        /// <summary>
        /// Puts every element targeted by a modify reference into its configuring state, applies
        /// the modifications, then takes the elements out again. If a modification throws, for
        /// example when a remove-and-re-add cannot remove, LeaveConfiguringState is not reached.
        /// </summary>
        private bool ModifyElements(
            PubSubConfiguration2DataType conf,
            PubSubConfigurationRefDataType[] references,
            int count,
            NodeId[] roles,
            PubSubConfigurationChangeResult ret)
        {
            EnterConfiguringState(conf, references, count);
            var changesApplied = ModifyElementsInternal(conf, references, count, roles, ret);
            LeaveConfiguringState(conf, references, count);
            return changesApplied;
        }

        /// <summary>
        /// Applies modifications from the top down: security groups, published data sets,
        /// connections, reader groups, writer groups, readers, then writers. The names of data sets
        /// modified successfully are collected so their writers can be rebuilt afterwards.
        /// </summary>
        private bool ModifyElementsInternal(
            PubSubConfiguration2DataType conf,
            PubSubConfigurationRefDataType[] references,
            int count,
            NodeId[] roles,
            PubSubConfigurationChangeResult ret)
        {
            var changesApplied = false;
            // Duplicate names collapse in the set, so each affected data set is handled once.
            var modifiedDataSets = new HashSet<string>();

            // Each loop scans the whole reference array for one kind, so references of the same
            // kind are handled in request order.
            for (int ii = 0; ii < count; ii++)
            {
                var r = references[ii];

                if (IsRef(r, PubSubConfigurationRefMask.ReferenceSecurityGroup) && IsOp(r, PubSubConfigurationRefMask.ElementModify))
                {
                    ModifySecurityGroup(conf, r, roles, out var code, out var nodeId, out _);
                    ret.ReferencesResults[ii] = code;
                    ret.ConfigurationObjects[ii] = nodeId;
                    changesApplied |= code.IsGood();
                    TracePubSubConfiguration("Modify", conf, references, ii, code);
                }
            }

            for (int ii = 0; ii < count; ii++)
            {
                var r = references[ii];

                if (IsRef(r, PubSubConfigurationRefMask.ReferencePubDataset) && IsOp(r, PubSubConfigurationRefMask.ElementModify))
                {
                    ModifyPublishedDataSet(conf, r, out var code, out var nodeId, out var name);
                    ret.ReferencesResults[ii] = code;
                    ret.ConfigurationObjects[ii] = nodeId;
                    changesApplied |= code.IsGood();

                    if (code.IsGood())
                    {
                        modifiedDataSets.Add(name);
                    }

                    TracePubSubConfiguration("Modify", conf, references, ii, code);
                }
            }

            for (int ii = 0; ii < count; ii++)
            {
                var r = references[ii];

                if (IsRef(r, PubSubConfigurationRefMask.ReferenceConnection) && IsOp(r, PubSubConfigurationRefMask.ElementModify))
                {
                    ModifyConnection(conf, r, out var code, out var nodeId);
                    ret.ReferencesResults[ii] = code;
                    ret.ConfigurationObjects[ii] = nodeId;
                    changesApplied |= code.IsGood();
                    TracePubSubConfiguration("Modify", conf, references, ii, code);
                }
            }

            for (int ii = 0; ii < count; ii++)
            {
                var r = references[ii];

                if (IsRef(r, PubSubConfigurationRefMask.ReferenceReaderGroup) && IsOp(r, PubSubConfigurationRefMask.ElementModify))
                {
                    ModifyReaderGroup(conf, r, out var code, out var nodeId);
                    ret.ReferencesResults[ii] = code;
                    ret.ConfigurationObjects[ii] = nodeId;
                    changesApplied |= code.IsGood();
                    TracePubSubConfiguration("Modify", conf, references, ii, code);
                }
            }

            for (int ii = 0; ii < count; ii++)
            {
                var r = references[ii];

                if (IsRef(r, PubSubConfigurationRefMask.ReferenceWriterGroup) && IsOp(r, PubSubConfigurationRefMask.ElementModify))
                {
                    ModifyWriterGroup(conf, r, out var code, out var nodeId);
                    ret.ReferencesResults[ii] = code;
                    ret.ConfigurationObjects[ii] = nodeId;
                    changesApplied |= code.IsGood();
                    TracePubSubConfiguration("Modify", conf, references, ii, code);
                }
            }

            for (int ii = 0; ii < count; ii++)
            {
                var r = references[ii];

                if (IsRef(r, PubSubConfigurationRefMask.ReferenceReader) && IsOp(r, PubSubConfigurationRefMask.ElementModify))
                {
                    ModifyReader(conf, r, roles, out var code, out var nodeId);
                    ret.ReferencesResults[ii] = code;
                    ret.ConfigurationObjects[ii] = nodeId;
                    changesApplied |= code.IsGood();
                    TracePubSubConfiguration("Modify", conf, references, ii, code);
                }
            }

            for (int ii = 0; ii < count; ii++)
            {
                var r = references[ii];

                if (IsRef(r, PubSubConfigurationRefMask.ReferenceWriter) && IsOp(r, PubSubConfigurationRefMask.ElementModify))
                {
                    ModifyWriter(conf, r, roles, out var code, out var nodeId);
                    ret.ReferencesResults[ii] = code;
                    ret.ConfigurationObjects[ii] = nodeId;
                    changesApplied |= code.IsGood();
                    TracePubSubConfiguration("Modify", conf, references, ii, code);
                }
            }

            // writers of modified data sets are re-added
            if (modifiedDataSets.Any())
            {
                // Pairs are collected first and re-added afterwards, so the writer groups are not
                // changed while they are being enumerated. Each writer is serialised with no flags
                // and re-added with the caller's roles.
                var pairs = new List<WriterGroupModelDataSetWriterDataTypePair>();

                foreach (var c in m_connections)
                {
                    foreach (var group in c.WriterGroups)
                    {
                        foreach (var writer in group)
                        {
                            // The writer's PublishedDataSetName is compared with the live names
                            // that ModifyPublishedDataSet returned.
                            if (modifiedDataSets.Contains(writer.PublishedDataSetName))
                            {
                                pairs.Add(new WriterGroupModelDataSetWriterDataTypePair {
                                    WriterGroup = group,
                                    DataSetWriter = writer.ToDataType(PubSubDataTypeFlags.None),
                                });
                            }
                        }
                    }
                }

                foreach (var pair in pairs)
                {
                    // The codes of these rebuilds are discarded, so their failures appear neither
                    // in the per-reference results nor in ChangesApplied.
                    RemoveAndReaddWriter(pair.WriterGroup, pair.DataSetWriter, roles, out _, out _);
                }
            }

            return changesApplied;
        }

        /// <summary>
        /// Enters the configuring state top-down: connections, reader groups, writer groups,
        /// readers, then writers. LeaveConfiguringState walks the same kinds in reverse, so
        /// children leave before their parents.
        /// </summary>
        private void EnterConfiguringState(
            PubSubConfiguration2DataType conf,
            PubSubConfigurationRefDataType[] references,
            int count)
        {
            for (int ii = 0; ii < count; ii++)
            {
                var r = references[ii];

                if (IsRef(r, PubSubConfigurationRefMask.ReferenceConnection) && IsOp(r, PubSubConfigurationRefMask.ElementModify))
                {
                    EnterConfiguringStateConnection(conf, r);
                }
            }

            for (int ii = 0; ii < count; ii++)
            {
                var r = references[ii];

                if (IsRef(r, PubSubConfigurationRefMask.ReferenceReaderGroup) && IsOp(r, PubSubConfigurationRefMask.ElementModify))
                {
                    EnterConfiguringStateReaderGroup(conf, r);
                }
            }

            for (int ii = 0; ii < count; ii++)
            {
                var r = references[ii];

                if (IsRef(r, PubSubConfigurationRefMask.ReferenceWriterGroup) && IsOp(r, PubSubConfigurationRefMask.ElementModify))
                {
                    EnterConfiguringStateWriterGroup(conf, r);
                }
            }

            for (int ii = 0; ii < count; ii++)
            {
                var r = references[ii];

                if (IsRef(r, PubSubConfigurationRefMask.ReferenceReader) && IsOp(r, PubSubConfigurationRefMask.ElementModify))
                {
                    EnterConfiguringStateReader(conf, r);
                }
            }

            for (int ii = 0; ii < count; ii++)
            {
                var r = references[ii];

                if (IsRef(r, PubSubConfigurationRefMask.ReferenceWriter) && IsOp(r, PubSubConfigurationRefMask.ElementModify))
                {
                    EnterConfiguringStateWriter(conf, r);
                }
            }
        }

        private void LeaveConfiguringState(
            PubSubConfiguration2DataType conf,
            PubSubConfigurationRefDataType[] references,
            int count)
        {
            for (int ii = 0; ii < count; ii++)
            {
                var r = references[ii];

                if (IsRef(r, PubSubConfigurationRefMask.ReferenceWriter) && IsOp(r, PubSubConfigurationRefMask.ElementModify))
                {
                    LeaveConfiguringStateWriter(conf, r);
                }
            }

            for (int ii = 0; ii < count; ii++)
            {
                var r = references[ii];

                if (IsRef(r, PubSubConfigurationRefMask.ReferenceReader) && IsOp(r, PubSubConfigurationRefMask.ElementModify))
                {
                    LeaveConfiguringStateReader(conf, r);
                }
            }

            for (int ii = 0; ii < count; ii++)
            {
                var r = references[ii];

                if (IsRef(r, PubSubConfigurationRefMask.ReferenceWriterGroup) && IsOp(r, PubSubConfigurationRefMask.ElementModify))
                {
                    LeaveConfiguringStateWriterGroup(conf, r);
                }
            }

            for (int ii = 0; ii < count; ii++)
            {
                var r = references[ii];

                if (IsRef(r, PubSubConfigurationRefMask.ReferenceReaderGroup) && IsOp(r, PubSubConfigurationRefMask.ElementModify))
                {
                    LeaveConfiguringStateReaderGroup(conf, r);
                }
            }

            for (int ii = 0; ii < count; ii++)
            {
                var r = references[ii];

                if (IsRef(r, PubSubConfigurationRefMask.ReferenceConnection) && IsOp(r, PubSubConfigurationRefMask.ElementModify))
                {
                    LeaveConfiguringStateConnection(conf, r);
                }
            }
        }

        /// <summary>
        /// Adds in dependency order: security groups and published data sets first, then
        /// connections, reader groups, writer groups, readers and writers. A new child can
        /// therefore find a parent added by the same request.
        /// </summary>
        private bool AddElements(
            PubSubConfiguration2DataType conf,
            PubSubConfigurationRefDataType[] references,
            int count,
            NodeId[] roles,
            PubSubConfigurationChangeResult ret)
        {
            var changesApplied = false;

            for (int ii = 0; ii < count; ii++)
            {
                var r = references[ii];

                if (IsRef(r, PubSubConfigurationRefMask.ReferenceSecurityGroup) && IsOp(r, PubSubConfigurationRefMask.ElementAdd))
                {
                    AddSecurityGroup(conf, r, roles, out var code, out var nodeId, out var value);
                    ret.ReferencesResults[ii] = code;
                    ret.ConfigurationValues[ii] = value;
                    ret.ConfigurationObjects[ii] = nodeId;
                    changesApplied |= code.IsGood();
                    TracePubSubConfiguration("Add", conf, references, ii, code);
                }
            }

            for (int ii = 0; ii < count; ii++)
            {
                var r = references[ii];

                if (IsRef(r, PubSubConfigurationRefMask.ReferencePubDataset) && IsOp(r, PubSubConfigurationRefMask.ElementAdd))
                {
                    AddPublishedDataSet(conf, r, out var code, out var nodeId, out var value);
                    ret.ReferencesResults[ii] = code;
                    ret.ConfigurationValues[ii] = value;
                    ret.ConfigurationObjects[ii] = nodeId;
                    changesApplied |= code.IsGood();
                    TracePubSubConfiguration("Add", conf, references, ii, code);
                }
            }

            for (int ii = 0; ii < count; ii++)
            {
                var r = references[ii];

                if (IsRef(r, PubSubConfigurationRefMask.ReferenceConnection) && IsOp(r, PubSubConfigurationRefMask.ElementAdd))
                {
                    AddConnection(conf, r, out var code, out var nodeId, out var value);
                    ret.ReferencesResults[ii] = code;
                    ret.ConfigurationValues[ii] = value;
                    ret.ConfigurationObjects[ii] = nodeId;
                    changesApplied |= code.IsGood();
                    TracePubSubConfiguration("Add", conf, references, ii, code);
                }
            }

            for (int ii = 0; ii < count; ii++)
            {
                var r = references[ii];

                if (IsRef(r, PubSubConfigurationRefMask.ReferenceReaderGroup) && IsOp(r, PubSubConfigurationRefMask.ElementAdd))
                {
                    AddReaderGroup(conf, r, out var code, out var nodeId, out var value);
                    ret.ReferencesResults[ii] = code;
                    ret.ConfigurationValues[ii] = value;
                    ret.ConfigurationObjects[ii] = nodeId;
                    changesApplied |= code.IsGood();
                    TracePubSubConfiguration("Add", conf, references, ii, code);
                }
            }

            for (int ii = 0; ii < count; ii++)
            {
                var r = references[ii];

                if (IsRef(r, PubSubConfigurationRefMask.ReferenceWriterGroup) && IsOp(r, PubSubConfigurationRefMask.ElementAdd))
                {
                    AddWriterGroup(conf, r, out var code, out var nodeId, out var value);
                    ret.ReferencesResults[ii] = code;
                    ret.ConfigurationValues[ii] = value;
                    ret.ConfigurationObjects[ii] = nodeId;
                    changesApplied |= code.IsGood();
                    TracePubSubConfiguration("Add", conf, references, ii, code);
                }
            }

            for (int ii = 0; ii < count; ii++)
            {
                var r = references[ii];

                if (IsRef(r, PubSubConfigurationRefMask.ReferenceReader) && IsOp(r, PubSubConfigurationRefMask.ElementAdd))
                {
                    AddReader(conf, r, roles, out var code, out var nodeId, out var value);
                    ret.ReferencesResults[ii] = code;
                    ret.ConfigurationValues[ii] = value;
                    ret.ConfigurationObjects[ii] = nodeId;
                    changesApplied |= code.IsGood();
                    TracePubSubConfiguration("Add", conf, references, ii, code);
                }
            }

            for (int ii = 0; ii < count; ii++)
            {
                var r = references[ii];

                if (IsRef(r, PubSubConfigurationRefMask.ReferenceWriter) && IsOp(r, PubSubConfigurationRefMask.ElementAdd))
                {
                    AddWriter(conf, r, roles, out var code, out var nodeId, out var value);
                    ret.ReferencesResults[ii] = code;
                    ret.ConfigurationValues[ii] = value;
                    ret.ConfigurationObjects[ii] = nodeId;
                    changesApplied |= code.IsGood();
                    TracePubSubConfiguration("Add", conf, references, ii, code);
                }
            }

            return changesApplied;
        }

        /// <summary>
        /// Resolves a readable element kind and name from the document, then logs the outcome.
        /// </summary>
        private void TracePubSubConfiguration(
            string action,
            PubSubConfiguration2DataType conf,
            PubSubConfigurationRefDataType[] references,
            int i,
            StatusCode code)
        {
            GetPubSubConfigurationElementName(conf, references[i], out var element, out var name);
            TracePubSubConfiguration(action, element, i, code, name);
        }

        /// <summary>
        /// Failures are always logged as warnings with their diagnostic text, and successes only
        /// when info tracing is on. For example, a good add of writer W1 at index 2 logs "    [2]
        /// Add writer 'W1' with success.".
        /// </summary>
        private void TracePubSubConfiguration(string action, string element, int i, StatusCode code, string name)
        {
            var text = name == null ? element : element + " '" + name + "'";

            if (code.IsBad())
            {
                Trace.Warning($"    [{i}] {action} {text} with error {code}. {code.Diagnostics?.LocalizedText}");
                return;
            }

            if (Trace.IncludeInfo)
            {
                Trace.Info($"    [{i}] {action} {text} with success.");
            }
        }

        /// <summary>
        /// Maps the reference kind to a label and, when every index is in range, to the configured
        /// name. Indices out of range leave the name null instead of throwing. A mask with no
        /// reference bit or with several falls through to "unknown element", and push targets get a
        /// label but never a name.
        /// </summary>
        internal static void GetPubSubConfigurationElementName(
            PubSubConfiguration2DataType conf,
            PubSubConfigurationRefDataType reference,
            out string element,
            out string name)
        {
            name = null;

            switch (reference.ConfigurationMask & ReferencesMask)
            {
                case PubSubConfigurationRefMask.ReferenceConnection:
                    {
                        element = "connection";

                        // The int count and the unsigned index are compared as long values, so a
                        // huge index simply leaves the name null.
                        if (conf.Connections.Count > reference.ConnectionIndex)
                        {
                            name = conf.Connections[(int)reference.ConnectionIndex].Name;
                        }

                        break;
                    }

                case PubSubConfigurationRefMask.ReferencePubDataset:
                    {
                        element = "published dataset";

                        if (conf.PublishedDataSets.Count > reference.ElementIndex)
                        {
                            name = conf.PublishedDataSets[(int)reference.ElementIndex].Name;
                        }

                        break;
                    }

                case PubSubConfigurationRefMask.ReferencePushTarget:
                    {
                        element = "push target";
                        break;
                    }

                case PubSubConfigurationRefMask.ReferenceReader:
                    {
                        element = "reader";

                        if (conf.Connections.Count > reference.ConnectionIndex)
                        {
                            var con = conf.Connections[(int)reference.ConnectionIndex];

                            if (con.ReaderGroups.Count > reference.GroupIndex)
                            {
                                var group = con.ReaderGroups[(int)reference.GroupIndex];

                                if (group.DataSetReaders.Count > reference.ElementIndex)
                                {
                                    name = group.DataSetReaders[(int)reference.ElementIndex].Name;
                                }
                            }
                        }

                        break;
                    }

                case PubSubConfigurationRefMask.ReferenceReaderGroup:
                    {
                        element = "reader group";

                        if (conf.Connections.Count > reference.ConnectionIndex)
                        {
                            var con = conf.Connections[(int)reference.ConnectionIndex];

                            if (con.ReaderGroups.Count > reference.GroupIndex)
                            {
                                name = con.ReaderGroups[(int)reference.GroupIndex].Name;
                            }
                        }

                        break;
                    }

                case PubSubConfigurationRefMask.ReferenceWriter:
                    {
                        element = "writer";

                        if (conf.Connections.Count > reference.ConnectionIndex)
                        {
                            var con = conf.Connections[(int)reference.ConnectionIndex];

                            if (con.WriterGroups.Count > reference.GroupIndex)
                            {
                                var group = con.WriterGroups[(int)reference.GroupIndex];

                                if (group.DataSetWriters.Count > reference.ElementIndex)
                                {
                                    name = group.DataSetWriters[(int)reference.ElementIndex].Name;
                                }
                            }
                        }

                        break;
                    }

                case PubSubConfigurationRefMask.ReferenceWriterGroup:
                    {
                        element = "writer group";

                        if (conf.Connections.Count > reference.ConnectionIndex)
                        {
                            var con = conf.Connections[(int)reference.ConnectionIndex];

                            if (con.WriterGroups.Count > reference.GroupIndex)
                            {
                                name = con.WriterGroups[(int)reference.GroupIndex].Name;
                            }
                        }

                        break;
                    }

                case PubSubConfigurationRefMask.ReferenceSecurityGroup:
                    {
                        element = "security group";

                        if (conf.SecurityGroups.Count > reference.ElementIndex)
                        {
                            name = conf.SecurityGroups[(int)reference.ElementIndex].Name;
                        }

                        break;
                    }

                case PubSubConfigurationRefMask.ReferenceSubDataset:
                    {
                        element = "subscribed dataset";

                        if (conf.SubscribedDataSets.Count > reference.ElementIndex)
                        {
                            name = conf.SubscribedDataSets[(int)reference.ElementIndex].Name;
                        }

                        break;
                    }

                default:
                    {
                        element = "unknown element";
                        break;
                    }
            }
        }

        /// <summary>
        /// True only when the reference bits exactly equal the requested kind, so a mask carrying
        /// two reference kinds matches neither. For example, ReferenceWriter plus ElementAdd leaves
        /// ReferenceWriter after masking, which matches ReferenceWriter but not
        /// ReferenceWriterGroup.
        /// </summary>
        private bool IsRef(PubSubConfigurationRefDataType r, PubSubConfigurationRefMask val)
        {
            return (r.ConfigurationMask & ReferencesMask) == val;
        }

        /// <summary>
        /// Operation bits are tested with HasFlag, so one reference can carry several operations.
        /// It is then handled by each matching pass, and the later pass overwrites its result slot.
        /// </summary>
        private bool IsOp(PubSubConfigurationRefDataType r, PubSubConfigurationRefMask val)
        {
            return r.ConfigurationMask.HasFlag(val);
        }
        #endregion

        #region Template Constructors
        /// <summary>
        /// Builds an empty model through the template constructor without a template.
        /// </summary>
        public PublishSubscribeModel() : this(null, null)
        {
        }

        /// <summary>
        /// Copies a template node tree: arrays are cloned, child models are rebuilt from the
        /// template's children, and optional parts stay null when the template lacks them. The
        /// service-based state set up by the main constructor is not created on this path.
        /// </summary>
        public PublishSubscribeModel(PublishSubscribeModel template, DummyArgument dummy = null) : base(template, null)
        {
            if (template == null)
            {
                // Without a template only these two parts exist, and every other property declared
                // here stays at its default.
                PublishedDataSets = new DataSetFolderModel();
                Status = new PubSubStatusModel();
                return;
            }

            if (template.ConfigurationProperties != null)
            {
                // Cloning an array is shallow, so the element objects are shared with the
                // template.
                ConfigurationProperties = template.ConfigurationProperties.Clone() as NormeTra.UaBase.KeyValuePair[];
            }

            if (template.ConfigurationVersion.HasValue)
            {
                ConfigurationVersion = template.ConfigurationVersion;
            }

            if (template.DataSetClasses != null)
            {
                DataSetClasses = new FolderModel(template.DataSetClasses, null);
            }

            if (template.DefaultDatagramPublisherId.HasValue)
            {
                DefaultDatagramPublisherId = template.DefaultDatagramPublisherId;
            }

            if (template.DefaultSecurityKeyServices != null)
            {
                DefaultSecurityKeyServices = template.DefaultSecurityKeyServices.Clone() as EndpointDescription[];
            }

            if (template.Diagnostics != null)
            {
                Diagnostics = new PubSubDiagnosticsRootModel(template.Diagnostics, null);
            }

            // PublishedDataSets is copied unconditionally, unlike the optional parts above.
            PublishedDataSets = new DataSetFolderModel(template.PublishedDataSets, null);

            if (template.PubSubCapablities != null)
            {
                PubSubCapablities = new PubSubCapabilitiesModel(template.PubSubCapablities, null);
            }

            if (template.PubSubConfiguration != null)
            {
                PubSubConfiguration = new PubSubConfigurationModel(template.PubSubConfiguration, null);
            }

            // Status is always copied, since the template is known to be non-null at this point.
            Status = new PubSubStatusModel(template.Status);

            if (template.SubscribedDataSets != null)
            {
                SubscribedDataSets = new SubscribedDataSetFolderModel(template.SubscribedDataSets, null);
            }

            // A null profile list stays null because the clone is null-conditional.
            SupportedTransportProfiles = template.SupportedTransportProfiles?.Clone() as string[];
        }
        #endregion

        #region Public Properties
        /// <summary>
        /// Setters go through SetField with the property name. Setting ConfigurationVersion also
        /// updates the configuration's LastModifiedTime through the handler registered in the main
        /// constructor.
        /// </summary>
        [UaInstanceDeclaration(NamespaceUri = NormeTra.UaBase.Namespaces.OpcUa)]
        public NormeTra.UaBase.KeyValuePair[] ConfigurationProperties
        {
            get { return m_ConfigurationProperties; }
            set { SetField(ref m_ConfigurationProperties, value, nameof(ConfigurationProperties)); }
        }

        [UaInstanceDeclaration(NamespaceUri = NormeTra.UaBase.Namespaces.OpcUa)]
        public UInt32? ConfigurationVersion
        {
            get { return m_ConfigurationVersion; }
            set { SetField(ref m_ConfigurationVersion, value, nameof(ConfigurationVersion)); }
        }

        [UaInstanceDeclaration(NamespaceUri = NormeTra.UaBase.Namespaces.OpcUa)]
        public FolderModel DataSetClasses { get; set; }

        [UaInstanceDeclaration(NamespaceUri = NormeTra.UaBase.Namespaces.OpcUa)]
        public UInt64? DefaultDatagramPublisherId
        {
            get { return m_DefaultDatagramPublisherId; }
            set { SetField(ref m_DefaultDatagramPublisherId, value, nameof(DefaultDatagramPublisherId)); }
        }

        [UaInstanceDeclaration(NamespaceUri = NormeTra.UaBase.Namespaces.OpcUa)]
        public EndpointDescription[] DefaultSecurityKeyServices
        {
            get { return m_DefaultSecurityKeyServices; }
            set { SetField(ref m_DefaultSecurityKeyServices, value, nameof(DefaultSecurityKeyServices)); }
        }

        [UaInstanceDeclaration(NamespaceUri = NormeTra.UaBase.Namespaces.OpcUa)]
        public PubSubDiagnosticsRootModel Diagnostics { get; set; }

        [UaInstanceDeclaration(NamespaceUri = NormeTra.UaBase.Namespaces.OpcUa)]
        public DataSetFolderModel PublishedDataSets { get; set; }

        [UaInstanceDeclaration(NamespaceUri = NormeTra.UaBase.Namespaces.OpcUa)]
        public PubSubCapabilitiesModel PubSubCapablities { get; set; }

        [UaInstanceDeclaration(NamespaceUri = NormeTra.UaBase.Namespaces.OpcUa)]
        public PubSubConfigurationModel PubSubConfiguration { get; set; }

        [UaInstanceDeclaration(NamespaceUri = NormeTra.UaBase.Namespaces.OpcUa)]
        public PubSubStatusModel Status { get; set; }

        [UaInstanceDeclaration(NamespaceUri = NormeTra.UaBase.Namespaces.OpcUa)]
        public SubscribedDataSetFolderModel SubscribedDataSets { get; set; }

        [UaInstanceDeclaration(NamespaceUri = NormeTra.UaBase.Namespaces.OpcUa)]
        public string[] SupportedTransportProfiles
        {
            get { return m_SupportedTransportProfiles; }
            set { SetField(ref m_SupportedTransportProfiles, value, nameof(SupportedTransportProfiles)); }
        }
        #endregion

        #region DispatchMethod
        /// <summary>
        /// Every method on this object is routed to DispatchMethod, whatever the object and method
        /// ids are.
        /// </summary>
        public override CallMethodEventHandler GetMethodDispatcher(RequestContext context, NodeId objectId, NodeId methodId)
        {
            return DispatchMethod;
        }

        public override CallAsyncMethodEventHandler GetAsyncMethodDispatcher(RequestContext context, NodeId objectId, NodeId methodId)
        {
            return DispatchMethodAsync;
        }

        /// <summary>
        /// Uses the base class's methods object when it implements IPublishSubscribeMethods, and
        /// this model's own implementations otherwise. Only AddConnection, RemoveConnection and
        /// SetSecurityKeys are handled here, and other ids go to the base dispatcher.
        /// </summary>
        public override StatusCode DispatchMethod(
            RequestContext context,
            MethodHandle methodHandle,
            IList<Variant> inputArguments,
            List<StatusCode> inputArgumentResults,
            List<Variant> outputArguments)
        {
            var actual = PubSubKeyServiceMethods as IPublishSubscribeMethods ?? this;
            if (actual == null) return StatusCodes.BadUserAccessDenied;

            // AddConnection
            if (methodHandle.MethodDeclarationId == MethodIds.PublishSubscribeType_AddConnection)
            {
                NodeId connectionId;

                // Argument 0 is the connection configuration, and a missing or mistyped value
                // falls back to an empty configuration instead of failing. The new node id is
                // written to output 0 only on success.
                var result = actual.AddConnection(context,
                    this,
                    inputArguments[0].GetValue<PubSubConnectionDataType>(new PubSubConnectionDataType()),
                    out connectionId);

                if (result.IsGood())
                {
                    outputArguments[0] = connectionId;
                }

                return result;
            }

            // RemoveConnection
            if (methodHandle.MethodDeclarationId == MethodIds.PublishSubscribeType_RemoveConnection)
            {
                // Argument 0 is the node id of the connection to remove.
                var result = actual.RemoveConnection(context,
                    this,
                    inputArguments[0].ToNodeId());

                return result;
            }

            // SetSecurityKeys
            if (methodHandle.MethodDeclarationId == MethodIds.PublishSubscribeType_SetSecurityKeys)
            {
                // The arguments are, in order: group id, policy URI, current token id, current
                // key, future keys, time to next key and key lifetime. Null strings stay null so
                // that SetSecurityKeys can reject them.
                var result = actual.SetSecurityKeys(context,
                    this,
                    inputArguments[0].IsNull ? null : inputArguments[0].ToString(),
                    inputArguments[1].IsNull ? null : inputArguments[1].ToString(),
                    inputArguments[2].ToUInt32(),
                    inputArguments[3].ToByteString(),
                    inputArguments[4].ToByteStringArray(),
                    inputArguments[5].ToDouble(),
                    inputArguments[6].ToDouble());

                return result;
            }

            return base.DispatchMethod(context, methodHandle, inputArguments, inputArgumentResults, outputArguments);
        }

        /// <summary>
        /// Result shape for AddConnectionAsync: a status plus the node id of the new connection.
        /// </summary>
        public struct AddConnectionAsyncResult
        {
            public NormeTra.UaBase.StatusCode StatusCode;
            public NodeId ConnectionId;
        }

        /// <summary>
        /// Async counterpart of DispatchMethod. It uses the base class's async methods object, or
        /// this model when it implements the async interface, and answers BadNotImplemented when
        /// neither exists. The request's cancellation token is passed on to each call.
        /// </summary>
        public override async Task<CallMethodResult> DispatchMethodAsync(
            RequestContext context,
            MethodHandle methodHandle,
            IList<Variant> inputArguments)
        {
            var actual = PubSubKeyServiceAsyncMethods as IPublishSubscribeAsyncMethods ?? this as IPublishSubscribeAsyncMethods;
            var inputArgumentResults = new StatusCodeCollection();
            var outputArguments = new VariantCollection();

            StatusCode statusCode;

            if (actual == null)
            {
                statusCode = StatusCodes.BadNotImplemented;
            }
            else if (methodHandle.MethodDeclarationId == MethodIds.PublishSubscribeType_AddConnection)
            {
                // Same argument handling as the synchronous path, and the connection id is added
                // to the outputs only on success.
                var result = await actual.AddConnectionAsync(context,
                    this,
                    inputArguments[0].GetValue<PubSubConnectionDataType>(new PubSubConnectionDataType()),
                    context.CancellationToken).ConfigureAwait(false);

                statusCode = result.StatusCode;

                if (statusCode.IsGood())
                {
                    outputArguments.Add(result.ConnectionId);
                }
            }
            else if (methodHandle.MethodDeclarationId == MethodIds.PublishSubscribeType_RemoveConnection)
            {
                statusCode = await actual.RemoveConnectionAsync(context,
                    this,
                    inputArguments[0].ToNodeId(),
                    context.CancellationToken).ConfigureAwait(false);
            }
            else if (methodHandle.MethodDeclarationId == MethodIds.PublishSubscribeType_SetSecurityKeys)
            {
                statusCode = await actual.SetSecurityKeysAsync(context,
                    this,
                    inputArguments[0].IsNull ? null : inputArguments[0].ToString(),
                    inputArguments[1].IsNull ? null : inputArguments[1].ToString(),
                    inputArguments[2].ToUInt32(),
                    inputArguments[3].ToByteString(),
                    inputArguments[4].ToByteStringArray(),
                    inputArguments[5].ToDouble(),
                    inputArguments[6].ToDouble(),
                    context.CancellationToken).ConfigureAwait(false);
            }
            else
            {
                // Ids not handled here go to the base async dispatcher, whose result is returned
                // as it is.
                return await base.DispatchMethodAsync(context, methodHandle, inputArguments).ConfigureAwait(false);
            }

            // InputArgumentResults is always empty in the results built here.
            return new CallMethodResult {
                StatusCode = statusCode,
                InputArgumentResults = inputArgumentResults,
                OutputArguments = outputArguments,
            };
        }
        #endregion
        #region Private Methods
        /// <summary>
        /// A group counts as pushed only when it has a group id and its first key service endpoint
        /// describes a client application. The id then pairs the group id with that client's
        /// ApplicationUri, the same pairing that SetSecurityKeys builds from the session. Later
        /// endpoints in the array are not examined.
        /// </summary>
        internal static bool TryGetPushSecurityGroupId(string securityGroupId, EndpointDescription[] securityKeyServices, out AbsoluteSecurityGroupId id)
        {
            // For example, a first endpoint of type Client with ApplicationUri U gives the pair of
            // the group id and U, while a first endpoint of type Server gives false.
            if (securityGroupId == null ||
                securityKeyServices == null ||
                securityKeyServices.Length == 0 ||
                securityKeyServices[0].Server.ApplicationType != ApplicationType.Client)
            {
                id = default;
                return false;
            }
            id = new AbsoluteSecurityGroupId(securityGroupId, securityKeyServices[0].Server.ApplicationUri);
            return true;
        }
        #endregion

        #region Private Methods/Classes
        /// <summary>
        /// Folder method handlers installed by the constructor. Every method answers
        /// BadNotSupported and sets its outputs to null.
        /// </summary>
        private class NotSupportedSecurityGroupFolderMethods : ISecurityGroupFolderMethods
        {
            public StatusCode AddSecurityGroup(RequestContext context, SecurityGroupFolderModel model, string SecurityGroupName, Double KeyLifetime, string SecurityPolicyUri, UInt32 MaxFutureKeyCount, UInt32 MaxPastKeyCount, out string SecurityGroupId, out NodeId SecurityGroupNodeId)
            {
                SecurityGroupId = null;
                SecurityGroupNodeId = null;

                return StatusCodes.BadNotSupported;
            }

            public StatusCode AddSecurityGroupFolder(RequestContext context, SecurityGroupFolderModel model, string Name, out NodeId SecurityGroupFolderNodeId)
            {
                SecurityGroupFolderNodeId = null;

                return StatusCodes.BadNotSupported;
            }

            public StatusCode RemoveSecurityGroup(RequestContext context, SecurityGroupFolderModel model, NodeId SecurityGroupNodeId)
            {
                return StatusCodes.BadNotSupported;
            }

            public StatusCode RemoveSecurityGroupFolder(RequestContext context, SecurityGroupFolderModel model, NodeId SecurityGroupFolderNodeId)
            {
                return StatusCodes.BadNotSupported;
            }
        }

        /// <summary>
        /// Folder method handlers that do change the model. Groups are added and removed through
        /// the owning PublishSubscribeModel, and folders directly on the folder model.
        /// </summary>
        private class SecurityGroupFolderMethods : ISecurityGroupFolderMethods
        {
            private readonly PublishSubscribeModel m_pubSub;

            public SecurityGroupFolderMethods(PublishSubscribeModel pubSub)
            {
                m_pubSub = pubSub;
            }

            public StatusCode AddSecurityGroup(
                RequestContext context,
                SecurityGroupFolderModel model,
                string SecurityGroupName,
                Double KeyLifetime,
                string SecurityPolicyUri,
                UInt32 MaxFutureKeyCount,
                UInt32 MaxPastKeyCount,
                out string SecurityGroupId,
                out NodeId SecurityGroupNodeId)
            {
                // All Methods related to Security Groups cannot be called with the security none.
                if (context.SecurityMode == MessageSecurityMode.None)
                {
                    SecurityGroupId = null;
                    SecurityGroupNodeId = null;
                    return new StatusCode(StatusCodes.BadSecurityModeInsufficient);
                }

                // The policy must be one the folder lists as supported. Otherwise the call fails
                // with a thrown argument error rather than a returned status code.
                if (SecurityPolicyUri == null || !model.SupportedSecurityPolicyUris.Contains(SecurityPolicyUri))
                {
                    throw new MethodCallArgumentException("SecurityPolicyUri", "The security policy is not supported.");
                }

                // The group name also serves as its SecurityGroupId, and the group is placed at
                // the folder's path.
                var dataType = new SecurityGroupDataType {
                    SecurityGroupFolder = (NormeTra.UaBase.StringCollection)model.FullPath,
                    Name = SecurityGroupName,
                    SecurityGroupId = SecurityGroupName,
                    KeyLifetime = KeyLifetime,
                    SecurityPolicyUri = SecurityPolicyUri,
                    MaxFutureKeyCount = MaxFutureKeyCount,
                    MaxPastKeyCount = MaxPastKeyCount,
                };
                // Grants the well-known SecurityKeyServerAccess role browse, read, history read,
                // event and call rights. GetSecurityKeys checks the Call right against the
                // caller's roles.
                dataType.RolePermissions.Add(new RolePermissionType {
                    RoleId = ObjectIds.WellKnownRole_SecurityKeyServerAccess,
                    Permissions = PermissionTypeDataType.Browse |
                        PermissionTypeDataType.Read |
                        PermissionTypeDataType.ReadHistory |
                        PermissionTypeDataType.ReceiveEvents |
                        PermissionTypeDataType.Call,
                });

                // Goes through the model's AddSecurityGroup, which throws BadNotSupported when
                // there is no folder.
                var sg = m_pubSub.AddSecurityGroup(dataType);
                SecurityGroupNodeId = sg.NodeId;
                SecurityGroupId = sg.SecurityGroupId;
                return StatusCodes.Good;
            }

            public StatusCode AddSecurityGroupFolder(
                RequestContext context,
                SecurityGroupFolderModel model,
                string Name,
                out NodeId SecurityGroupFolderNodeId)
            {
                // A null or empty name is an argument error, thrown rather than returned.
                if (string.IsNullOrEmpty(Name))
                {
                    throw new MethodCallArgumentException("Name", "The Name argument may not be null or empty.");
                }

                // A duplicate folder name still yields the existing folder's node id, alongside
                // BadBrowseNameDuplicated.
                var existing = model.OfType<SecurityGroupFolderModel>()
                    .Where(f => f.Name == Name)
                    .FirstOrDefault();

                if (existing != null)
                {
                    SecurityGroupFolderNodeId = existing.NodeId;
                    return StatusCodes.BadBrowseNameDuplicated;
                }

                var folder = model.AddSecurityGroupFolder(Name);
                SecurityGroupFolderNodeId = folder.NodeId;
                return StatusCodes.Good;
            }

            public StatusCode RemoveSecurityGroup(
                RequestContext context,
                SecurityGroupFolderModel model,
                NodeId SecurityGroupNodeId)
            {
                // Only direct children of the given folder are searched, and removal then goes by
                // the found group's name.
                var group = model.OfType<SecurityGroupModel>()
                    .Where(f => f.NodeId == SecurityGroupNodeId)
                    .FirstOrDefault();

                if (group == null)
                {
                    return StatusCodes.BadNotFound;
                }

                // Removal goes through the model, so a server without a folder yields
                // BadNotSupported from there.
                return m_pubSub.RemoveSecurityGroup(group.Name);
            }

            public StatusCode RemoveSecurityGroupFolder(
                RequestContext context,
                SecurityGroupFolderModel model,
                NodeId SecurityGroupFolderNodeId)
            {
                var folder = model.OfType<SecurityGroupFolderModel>()
                    .Where(f => f.NodeId == SecurityGroupFolderNodeId)
                    .FirstOrDefault();

                if (folder == null)
                {
                    return StatusCodes.BadNotFound;
                }

                // Folders that are not empty are refused with BadRequestNotAllowed.
                if (!model.RemoveEmptyFolder(folder.Name))
                {
                    return new StatusCode(StatusCodes.BadRequestNotAllowed,
                        "The folder is not empty.");
                }

                return StatusCodes.Good;
            }
        }

        /// <summary>
        /// Decides where the security group of a writer or reader comes from, based on the key
        /// service endpoints configured for it.
        /// </summary>
        private class SecurityGroupSelector : IPubSubSecurityGroupProvider
        {
            private readonly string m_selfUri;
            private readonly SecurityGroupFolderModel m_folderModel;
            private readonly PushSecurityGroupManager m_pushManager;
            private readonly IPubSubSecurityGroupProvider m_remoteProvider;
            public SecurityGroupSelector(
                string selfUri,
                SecurityGroupFolderModel folderModel,
                PushSecurityGroupManager pushManager,
                IPubSubSecurityGroupProvider remoteProvider)
            {
                m_selfUri = selfUri;
                m_folderModel = folderModel;
                m_pushManager = pushManager;
                m_remoteProvider = remoteProvider;
            }

            /// <summary>
            /// Server endpoints: a group hosted by this server, found by id when the endpoint's
            /// ApplicationUri equals this server's, is returned directly, and otherwise the remote
            /// provider, if any, resolves the group from the whole endpoint list. Client endpoints
            /// mean the keys are pushed, so the push manager's group for that client and id is
            /// returned, created on first use. Unknown application types throw BadInvalidArgument.
            /// </summary>
            public IPubSubSecurityGroup GetSecurityGroup(EndpointDescription[] endpoints, string securityGroupId)
            {
                // A null list throws. An empty list passes both loops and reaches the final
                // BadNotSupported.
                if (endpoints == null) throw new ArgumentNullException(nameof(endpoints));

                // check if the endpoints are okay
                ApplicationType? sksType = default;
                // Every endpoint is validated before any is used, and all must share one
                // ApplicationType. One Server endpoint and one Client endpoint in the same list
                // therefore throw here.
                foreach (var e in endpoints)
                {
                    ValidateEndpoint(e);

                    if (sksType != null && e.Server.ApplicationType != sksType)
                    {
                        throw new InvalidOperationException("SKS of different ApplicationType");
                    }

                    sksType = e.Server.ApplicationType;
                }

                // process the SKS
                foreach (var service in endpoints)
                {
                    switch (service.Server.ApplicationType)
                    {
                        case ApplicationType.Server:
                            {
                                if (service.Server.ApplicationUri == m_selfUri && m_folderModel != null)
                                {
                                    // selfhosted group
                                    var sg = m_folderModel.FindSecurityGroupById(securityGroupId);

                                    if (sg != null)
                                    {
                                        // this message is to be sent to ourself
                                        return sg;
                                    }
                                }

                                if (m_remoteProvider != null)
                                {
                                    // use the provider to find the group
                                    return m_remoteProvider.GetSecurityGroup(endpoints, securityGroupId);
                                }

                                // Without a remote provider, and with no local match, the loop
                                // moves on to the next endpoint.
                                break;
                            }

                        case ApplicationType.Client:
                            {
                                // a push target
                                var id = new AbsoluteSecurityGroupId(securityGroupId, service.Server.ApplicationUri);

                                if (m_pushManager.TryGetSecurityGroup(id, out var group))
                                {
                                    return group;
                                }

                                // First use creates a pushed group, which SetSecurityKeys can
                                // later fill for the same client and id.
                                return m_pushManager.AddSecurityGroup(id);
                            }

                        default:
                            throw new StatusException(StatusCodes.BadInvalidArgument,
                                "The ApplicationType shall be either SERVER or CLIENT.");
                    }
                }

                throw new StatusException(StatusCodes.BadNotSupported,
                    "No SKS was found.");
            }

            /// <summary>
            /// Each key service endpoint must have an empty URL, gateway, discovery profile and
            /// certificate, the SignAndEncrypt mode and a security level of 0. Any breach throws
            /// InvalidOperationException, which GetSecurityGroup passes on.
            /// </summary>
            private void ValidateEndpoint(EndpointDescription endpoint)
            {
                if (!string.IsNullOrEmpty(endpoint.EndpointUrl))
                {
                    throw new InvalidOperationException("EndpointUrl shall be null or empty, but is '" + endpoint.EndpointUrl + "'");
                }

                if (!string.IsNullOrEmpty(endpoint.Server.GatewayServerUri))
                {
                    // GatewayServerUrl shall be null or empty
                    throw new InvalidOperationException("GatewayServerUri shall be null or empty.");
                }

                if (!string.IsNullOrEmpty(endpoint.Server.DiscoveryProfileUri))
                {
                    // When DiscoveryProfileUrl is in use, the transports shall have a common security policy
                    throw new InvalidOperationException("DiscoveryProfileUri shall be null or empty.");
                }

                if (endpoint.ServerCertificate != null && endpoint.ServerCertificate.Length != 0)
                {
                    // The ServerCertificate shall be null or empty
                    throw new InvalidOperationException("The ServerCertificate shall be null or empty.");
                }

                if (endpoint.SecurityMode != MessageSecurityMode.SignAndEncrypt)
                {
                    // SecurityMode shall be SIGNANDENCRYPT
                    throw new InvalidOperationException("The security mode shall be SIGNANDENCRYPT.");
                }

                if (endpoint.SecurityLevel != 0)
                {
                    // SecurityLevel shall be 0
                    throw new InvalidOperationException("The security level shall be 0.");
                }
            }
        }

        /// <summary>
        /// Pairs a live writer group with a detached copy of one writer's configuration, so that
        /// writers can be rebuilt after the enumeration that found them has finished.
        /// </summary>
        private struct WriterGroupModelDataSetWriterDataTypePair
        {
            public WriterGroupModel WriterGroup { get; set; }

            public DataSetWriterDataType DataSetWriter { get; set; }
        }
        #endregion
    }
}
