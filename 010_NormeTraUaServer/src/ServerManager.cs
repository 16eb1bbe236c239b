/*
 * Builds the running state of an OPC UA-style server at startup and releases it at shutdown.
 * OnServerStarting reads settings and limits, then creates the managers and starts them in a fixed
 * order: address space, then sessions, then subscriptions. It then links the Server, diagnostics,
 * configuration, certificate group and trust list models to address space nodes, starts the key
 * credential and PubSub parts, and publishes the limits as ServerCapabilities values. Dispose
 * stops the timers first, then releases the managers, and nulls each field. AddNodePermissions
 * passes permission changes to CoreNodeManager for namespaces 0 and 1 only.
 * SetServerRedundancyCapabilities keeps or deletes the RedundantServerArray node depending on the
 * configured redundancy mode.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using NormeTra.UaBase;
using NormeTra.UaSchema;
using NormeTra.UaServer.Model;
using System.Linq.Expressions;
using System.Runtime.InteropServices;


namespace NormeTra.UaServer
{
    #region Class ServerManager

    public partial class ServerManager : SessionServerBase, IServerMethods, IServerConfigurationMethods, ITraceObjectMethods
    {
        /// <summary>
        /// Set to true near the end of OnServerStarting, after every manager, model and certificate
        /// group has been created and linked.
        /// </summary>
        private bool m_running;
        private ITranslationManager m_translationManager;
        private SessionManager m_sessionManager;
        private SubscriptionManager m_subscriptionManager;
        private AggregateManager m_aggregateManager;
        private RootNodeManager m_rootNodeManager;
        private TypeManager m_typeManager;
        private FilterManager m_filterManager;
        private IScopeMapper m_scopeMapper;
        private ICertificateValidator m_userCertificateValidator;
        private ServerModel m_serverObject;
        private ServerDiagnosticsModel m_diagnostics;
        /// <summary>
        /// Maps each certificate group's object NodeId to its model. It holds the default
        /// application group, one entry per extra configured group, and the user token group when
        /// that group is enabled.
        /// </summary>
        private Dictionary<NodeId, CertificateGroupModel> m_certificateGroups;
        /// <summary>
        /// Built once in OnServerStarting with an empty string entry, an anonymous UserIdentity,
        /// ServiceType.Unknown and no secure channel. It is used for the internal node deletes and
        /// attribute writes made while the server starts.
        /// </summary>
        private RequestContext m_defaultRequestContext;
        private long m_nextId;
        private ServerSettings m_settings;
        private SessionLimits m_sessionLimits;
        /// <summary>
        /// Created only when registration is enabled. It is a one-shot timer: its due time is 1000
        /// ms and its period is Timeout.Infinite.
        /// </summary>
        private Timer m_registrationTimer;
        private Timer m_shutdownTimer;
        private Timer m_secondsTillShutDownTimer;
        private ServerInternalClient m_internalClient;
        private ServerConfigurationModel m_configuration;
        private HistoryServerCapabilitiesModel m_historyCapabilities;
        private ICertificate m_newCertificate;
        private IUserManager m_userManager;
        private UserManagementModel m_userManagementModel;
        /// <summary>
        /// Created at the end of OnServerStarting on the server's ThreadPool. Its MaxCount is
        /// bounded by twice the session limit.
        /// </summary>
        private JobQueue<IEndpointIncomingRequest> m_preAuthenticatedRequestsQueue;
        private string m_pubSubConfigurationFile;
        private IDisposable m_publishSubscribeModel;
        private IDisposable m_publishSubscribeBinding;
        /// <summary>
        /// Used to run work on the ThreadPool. OnServerStarting creates it only if no context has
        /// already been assigned.
        /// </summary>
        private SynchronizationContext m_synchronizationContext;
        private KeyCredentialConfigurationFolderModel m_keyCredentialConfiguration;
        private IDisposable m_keyCredentialConfigurationBinding;
        /// <summary>
        /// Static read-only collection that gives the ConfigureAdmin well-known role Read and Call
        /// permissions and nothing else.
        /// </summary>
        private static readonly RolePermissionTypeCollection s_keyCredentialRolePermissions = new RolePermissionTypeCollection { new RolePermissionType { RoleId = ObjectIds.WellKnownRole_ConfigureAdmin, Permissions = PermissionType.Read | PermissionType.Call } };
        /// <summary>
        /// Gives the SecurityAdmin well-known role Read and Call permissions, in the same shape as
        /// the key credential collection above.
        /// </summary>
        private static readonly RolePermissionTypeCollection s_sksAdminRolePermissions = new RolePermissionTypeCollection { new RolePermissionType { RoleId = ObjectIds.WellKnownRole_SecurityAdmin, Permissions = PermissionType.Read | PermissionType.Call } };
        /// <summary>
        /// These four are public delegate fields, not events, so outside code can assign them
        /// directly as well as combine handlers with +=.
        /// </summary>
        public EventHandler<CreateEventMonitoredItemEventArgs> EventMonitoringStarted;
        public EventHandler<ModifyEventMonitoredItemEventArgs> EventMonitoringModified;
        public EventHandler<SetEventMonitoringModeEventArgs> EventMonitoringModeSet;
        public EventHandler<DeleteEventMonitoredItemEventArgs> EventMonitoringStopped;
        private IKeyCredentialStore m_keyCredentialStore;
        private IKeyCredentialProvider m_keyCredentialProvider;

        /// <summary>
        /// Called when the service is stopping.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            // Managed members are released only on an explicit dispose. A finalizer-driven call
            // (disposing false) goes straight to the base class.
            if (disposing)
            {
                // The three timers are disposed before any manager, so registration and shutdown
                // callbacks are stopped before the managers they run beside are released. Each
                // field is set to null, so a second Dispose call skips members already released.
                if (m_registrationTimer != null)
                {
                    m_registrationTimer.Dispose();
                    m_registrationTimer = null;
                }

                if (m_shutdownTimer != null)
                {
                    m_shutdownTimer.Dispose();
                    m_shutdownTimer = null;
                }

                if (m_secondsTillShutDownTimer != null)
                {
                    m_secondsTillShutDownTimer.Dispose();
                    m_secondsTillShutDownTimer = null;
                }

                if (m_subscriptionManager != null)
                {
                    m_subscriptionManager.Dispose();
                    m_subscriptionManager = null;
                }

                if (m_sessionManager != null)
                {
                    m_sessionManager.Dispose();
                    m_sessionManager = null;
                }

                if (m_rootNodeManager != null)
                {
                    m_rootNodeManager.Dispose();
                    m_rootNodeManager = null;
                }

                // The translation manager is typed as an interface. It is disposed only when the
                // concrete instance also implements IDisposable, but the field is cleared in
                // either case.
                if (m_translationManager != null)
                {
                    if (m_translationManager is IDisposable translator)
                    {
                        translator.Dispose();
                    }

                    m_translationManager = null;
                }

                if (m_aggregateManager != null)
                {
                    m_aggregateManager.Dispose();
                    m_aggregateManager = null;
                }

                // The request queue is only cleared of pending requests, not disposed, and then
                // dropped.
                if (m_preAuthenticatedRequestsQueue != null)
                {
                    m_preAuthenticatedRequestsQueue.Clear();
                    m_preAuthenticatedRequestsQueue = null;
                }

                if (m_userManagementModel != null)
                {
                    m_userManagementModel.Dispose();
                    m_userManagementModel = null;
                }
            }

            // The base class is disposed last, after every member this class owns has been
            // released.
            base.Dispose(disposing);
        }

        /// <summary>
        /// The order of the steps matters. Settings and limits are read before the managers that
        /// take them, and the root node manager starts before any step that deletes nodes or sets
        /// permissions. Session and subscription management start before the Server object is
        /// linked. The capability values are written only after every model is linked to its node.
        /// </summary>
        protected override void OnServerStarting(ApplicationInstanceBase application)
        {
            #region Trace
            // The entry trace and the exit trace in the finally block form a pair. The exit line
            // is logged even when a startup step throws, and the exception still propagates to the
            // caller.
            if (TraceServerModuleInfo.IncludeProgramFlow)
            {
                TraceServerModuleInfo.ProgramFlow("=> ServerManager.OnServerStarting");
            }
            #endregion

            try
            {
                // read the service settings.
                m_settings = new ServerSettings(application);

                // read the session configuration settings.
                m_sessionLimits = new SessionLimits(application);

                // read the subscription configuration settings.
                var subscriptionLimits = new SubscriptionLimits(application);

                // create the translation manager used to map numeric identifiers to strings.
                m_translationManager = CreateTranslationManager(application);

                // create the aggregate manager.
                m_aggregateManager = new AggregateManager(this);

                // create the session manager.
                m_sessionManager = new SessionManager(this, m_sessionLimits);

                // create the subscription manager.
                m_subscriptionManager = new SubscriptionManager(this, subscriptionLimits);

                // create the root node manager.
                m_rootNodeManager = new RootNodeManager(this);

                // create the type manager.
                m_typeManager = new TypeManager(this);

                // create the filter manager
                m_filterManager = new FilterManager(this);

                // create the internal client.
                m_internalClient = new ServerInternalClient(this);

                // A context assigned before startup is kept. A new thread-pool-backed context is
                // created only when the field is still null.
                if (m_synchronizationContext == null)
                {
                    m_synchronizationContext = new ThreadPoolSynchronizationContext(ThreadPool);
                }

                // start the resource manager.
                if (ResourceManager != null)
                {
                    LoadDefaultStrings();
                }

                // fetch the request context that should be used when dealing with no server.
                m_defaultRequestContext = new RequestContext(
                    this,
                    new[] { string.Empty },
                    new UserIdentity(),
                    ServiceType.Unknown,
                    (SecureChannelContext)null);

                // create the scope mapper.
                m_scopeMapper = CreateScopeMapper();

                // start the certificate validators.
                m_userCertificateValidator = InitializeUserCertificateValidator();

                // startup the address space manager.
                m_rootNodeManager.Startup();
                // Each Startup call is followed by its matching On…Started hook, so the hook sees
                // a manager that has already started.
                OnRootNodeManagerStarted(m_rootNodeManager);

                // These role and permission steps run after the address space has started and
                // before the session manager starts, so role permissions are in place before any
                // session can be created.
                CallLoadRoleConfiguration();

                //add role configuration content to address space
                AddRoleConfigurationsContentToAddressspace();

                SetPermissionsForRoles();

                // This runs before the Server object exists. It only keeps or deletes the
                // RedundantServerArray node; the RedundancySupport value itself is copied onto the
                // model further down.
                SetServerRedundancyCapabilities();
                SetServerHistoryCapabilities();
                EvaluateNamespaceMetaDataType();

                EvaluateRolePermissions();

                // startup the session management.
                m_sessionManager.Startup();
                // The subscription manager starts after the session manager. This keeps the same
                // order in which the two were created.
                OnSessionManagerStarted(m_sessionManager);

                // startup the subscription management.
                m_subscriptionManager.Startup();
                OnSubscriptionManagerStarted(m_subscriptionManager);

                // create the server object.
                m_serverObject = new ServerModel(this);

                // The Server model takes its auditing flag straight from the audit setting that
                // was read at the start.
                m_serverObject.Auditing = m_settings.IsAuditActivated;

                m_serverObject.ServiceLevel = 255;
                m_serverObject.EstimatedReturnTime = DateTime.MinValue;

                // initialize minimal server status until the server is loaded.
                m_serverObject.ServerStatus.CurrentTime = DateTime.UtcNow;
                // StartTime and CurrentTime are each taken from a separate DateTime.UtcNow call,
                // so they can differ by a few ticks.
                m_serverObject.ServerStatus.StartTime = DateTime.UtcNow;
                m_serverObject.ServerStatus.State = ServerState.Running;
                m_serverObject.ServerStatus.ShutdownReason = LocalizedText.Null;
                m_serverObject.ServerStatus.SecondsTillShutdown = 0;
                m_serverObject.ServerStatus.BuildInfo.ProductUri = m_settings.ProductUri;
                m_serverObject.ServerStatus.BuildInfo.ProductName = m_settings.ProductName;
                m_serverObject.ServerStatus.BuildInfo.ManufacturerName = m_settings.ManufacturerName;
                m_serverObject.ServerStatus.BuildInfo.SoftwareVersion = m_settings.SoftwareVersion;
                m_serverObject.ServerStatus.BuildInfo.BuildNumber = m_settings.BuildNumber;
                m_serverObject.ServerStatus.BuildInfo.BuildDate = m_settings.BuildDate;

                // initialize the list of advertised software certificates.
                m_serverObject.ServerCapabilities.SoftwareCertificates = new SignedSoftwareCertificate[0];

                // With no redundancy settings, RedundancySupport is left at the model's default
                // value.
                if (m_settings.RedundancyCapabilities != null)
                {
                    m_serverObject.ServerRedundancy.RedundancySupport = m_settings.RedundancyCapabilities.RedundancySupport;
                }

                // The Server object's method calls are routed to this instance through its
                // IServerMethods implementation.
                m_serverObject.ServerMethods = this;
                // LinkModelToNode returns a handle that is stored on the model. The same call
                // pattern is used below for diagnostics, configuration, certificate groups and
                // trust lists.
                m_serverObject.ModelHandle = m_rootNodeManager.LinkModelToNode(NormeTra.UaBase.ObjectIds.Server, m_serverObject, null, null, 1000, false);

                // create the diagnostics for the server.
                m_diagnostics = new ServerDiagnosticsModel(this);

                // enable diagnostics collection by default.
                m_diagnostics.EnabledFlag = true;

                // link the model to the address space.
                m_diagnostics.ModelHandle = m_rootNodeManager.LinkModelToNode(NormeTra.UaBase.ObjectIds.Server_ServerDiagnostics, m_diagnostics, null, null, 1000, false);

                // start the registration service.
                if (m_settings.RegistrationEnabled)
                {
                    // The registration callback fires once, one second after startup, because the
                    // period is Timeout.Infinite.
                    m_registrationTimer = new Timer(OnRegisterServer, null, 1000, Timeout.Infinite);
                }

                // create the configuration object.
                m_configuration = new ServerConfigurationModel();
                // PFX is advertised as the only private key format, and the trust list size limit
                // is set to 0.
                m_configuration.ServerCapabilities = m_settings.Capabilities;
                m_configuration.SupportedPrivateKeyFormats = new[] { "PFX" };
                m_configuration.MaxTrustListSize = 0;
                m_configuration.MulticastDnsEnabled = false;
                m_configuration.ApplicationType = application.ApplicationType;
                m_configuration.ProductUri = m_settings.ProductUri;
                m_configuration.ApplicationUri = application.ApplicationUri;
                m_configuration.ModelHandle = RootNodeManager.LinkModelToNode(ObjectIds.ServerConfiguration, m_configuration, null, null, 1000, false);
                m_configuration.ServerConfigurationMethods = this;

                // SetUserManagementIfConfigured
                SetUserManagementIfConfigured();

                // Initialize Certificate Groups.

                m_certificateGroups = new Dictionary<NodeId, CertificateGroupModel>();

                // add model for the default application group.
                var model = new CertificateGroupModel();
                // This requires at least one configured certificate group whose first certificate
                // type exists. Only that first type is advertised for the default application
                // group.
                model.CertificateTypes = new[] { Application.CertificateGroups[0].CertificateTypes[0].Id };
                model.Group = Application.CertificateGroups[0];
                model.ModelHandle = RootNodeManager.LinkModelToNode(ObjectIds.ServerConfiguration_CertificateGroups_DefaultApplicationGroup, model, null, null, 1000, false);

                // The trust list is made writable for both the server and users. Its four file
                // operations are routed to this class's handlers.
                TrustListModel trustList = model.TrustList;
                trustList.Writable = true;
                trustList.UserWritable = true;
                trustList.FileMethods = model.TrustList;
                trustList.ReadTrustListRequested += OnTrustListRead;
                trustList.WriteTrustListRequested += OnTrustListWrite;
                trustList.AddCertificateRequested += OnTrustListAddCertificate;
                trustList.RemoveCertificateRequested += OnTrustListRemoveCertificate;
                // UserData carries the owning group model along with the trust list.
                trustList.UserData = model;
                trustList.ModelHandle = RootNodeManager.LinkModelToNode(ObjectIds.ServerConfiguration_CertificateGroups_DefaultApplicationGroup_TrustList, trustList, null, null, 1000, false);

                // The default application group is keyed by its well-known NodeId. The extra
                // groups below use generated NodeIds instead.
                m_certificateGroups[ObjectIds.ServerConfiguration_CertificateGroups_DefaultApplicationGroup] = model;

                // add nodes for any other application groups.
                for (int ii = 1; ii < Application.CertificateGroups.Count; ii++)
                {
                    // Extra groups start at index 1, because index 0 was already mapped to the
                    // default application group.
                    CertificateGroup group = Application.CertificateGroups[ii];

                    CreateObjectSettings settings = new CreateObjectSettings();
                    settings.ParentNodeId = ObjectIds.ServerConfiguration_CertificateGroups;
                    settings.ReferenceTypeId = ReferenceTypeIds.HasComponent;
                    // The NodeId is built from the loop index in namespace 1. For example, ii = 2
                    // gives the string identifier "CertificateGroup2", and the group's own name is
                    // used only for the BrowseName.
                    settings.RequestedNodeId = new NodeId("CertificateGroup" + ii.ToString(), 1);
                    settings.BrowseName = new QualifiedName(group.Name, 1);
                    settings.TypeDefinitionId = ObjectTypeIds.CertificateGroupType;

                    // Unlike the well-known default group, each extra group needs a new object
                    // node, created under the CertificateGroups folder with a HasComponent
                    // reference.
                    ObjectNode directory = CoreNodeManager.CreateObject(DefaultRequestContext, settings);

                    model = new CertificateGroupModel();
                    model.CertificateTypes = new[] { group.CertificateTypes[0].Id };
                    // Only the first certificate type of each extra group is advertised, just as
                    // for the default group.
                    model.ModelHandle = RootNodeManager.LinkModelToNode(directory.NodeId, model, null, null, 1000, false);
                    model.Group = group;

                    trustList = model.TrustList;
                    trustList.Writable = true;
                    trustList.UserWritable = true;
                    trustList.FileMethods = model.TrustList;
                    trustList.ReadTrustListRequested += OnTrustListRead;
                    trustList.WriteTrustListRequested += OnTrustListWrite;
                    trustList.AddCertificateRequested += OnTrustListAddCertificate;
                    trustList.RemoveCertificateRequested += OnTrustListRemoveCertificate;
                    trustList.UserData = model;
                    // The trust list is attached through a helper, not through a fixed TrustList
                    // NodeId, because the parent node here is created at run time.
                    LinkTrustlistModelToCertificateGroup(trustList, directory);

                    // The group is stored under the NodeId that was requested when the node was
                    // created.
                    m_certificateGroups[settings.RequestedNodeId] = model;

                    // set node permissions identical to the default application group.
                    var node = CoreNodeManager.FindInMemoryNode(ObjectIds.ServerConfiguration_CertificateGroups_DefaultApplicationGroup);
                    // The default application group's role permissions and access restrictions are
                    // copied onto the new group node. The access restrictions pass through int to
                    // change enum types.
                    CoreNodeManager.SetNodePermissions(directory.NodeId, node.RolePermissions, true);
                    CoreNodeManager.SetNodeAccessRestriction(directory.NodeId, (AccessRestrictionType)(int)node.AccessRestrictions, true);
                }

                // The user token group node is deleted if there are no UserIdentity settings, if
                // certificate user tokens are disabled, or if online trust list configuration is
                // turned off. For example, EnableCertificate true with
                // DisableUserCertificateTrustListOnlineConfiguration false takes the else branch.
                if (Application.ApplicationSettings.ServerSettings?.UserIdentity == null || !Application.ApplicationSettings.ServerSettings.UserIdentity.EnableCertificate || Application.ApplicationSettings.ServerSettings.UserIdentity.DisableUserCertificateTrustListOnlineConfiguration)
                {
                    m_rootNodeManager.DeleteNode(DefaultRequestContext, ObjectIds.ServerConfiguration_CertificateGroups_DefaultUserTokenGroup, true);
                }
                else
                {
                    // add node for the certificates user identity token group.
                    if (UserCertificateValidator is DefaultCertificateValidator certificateValidator)
                    {
                        // This branch runs only when the user certificate validator is a
                        // DefaultCertificateValidator. With any other validator, the node is
                        // neither deleted nor linked to a model.
                        model = new CertificateGroupModel();
                        model.CertificateTypes = new NodeId[0];
                        // The group has no certificate types. Its trusted and issuer store paths
                        // come from the validator's own settings, so trust list edits act on the
                        // stores that the validator uses.
                        model.Group = new CertificateGroup() { Name = "DefaultUserTokenGroup", TrustedStoreLocation = certificateValidator.Settings.TrustedStore.StorePath, IssuersStoreLocation = certificateValidator.Settings.IssuersStore.StorePath };
                        model.ModelHandle = RootNodeManager.LinkModelToNode(ObjectIds.ServerConfiguration_CertificateGroups_DefaultUserTokenGroup, model, null, null, 1000, false);

                        trustList = model.TrustList;
                        trustList.Writable = true;
                        trustList.UserWritable = true;
                        trustList.FileMethods = model.TrustList;
                        // The user token trust list uses its own set of four handlers, separate
                        // from those of the application groups.
                        trustList.ReadTrustListRequested += OnUserCertificateTokenTrustListRead;
                        trustList.WriteTrustListRequested += OnUserCertificateTokenTrustListWrite;
                        trustList.AddCertificateRequested += OnUserCertificateTokenTrustListAddCertificate;
                        trustList.RemoveCertificateRequested += OnUserCertificateTokenTrustTrustListRemoveCertificate;
                        trustList.UserData = model;
                        trustList.ModelHandle = RootNodeManager.LinkModelToNode(ObjectIds.ServerConfiguration_CertificateGroups_DefaultUserTokenGroup_TrustList, trustList, null, null, 1000, false);

                        m_certificateGroups[ObjectIds.ServerConfiguration_CertificateGroups_DefaultUserTokenGroup] = model;
                    }
                }

                // server does not support HTTPS.
                m_rootNodeManager.DeleteNode(DefaultRequestContext, ObjectIds.ServerConfiguration_CertificateGroups_DefaultHttpsGroup, true);

                // Key credential configuration starts first. The key credential provider is
                // created next, before StartPubSub is called.
                StartKeyCredentialConfiguration();

                // start the pubsub client if available.
                m_keyCredentialProvider = CreateKeyCredentialProvider();
                // pubSubStarted stays false when no connection provider exists or when StartPubSub
                // returns false.
                bool pubSubStarted = false;

                if (Application.PubSubConnectionProvider != null)
                {
                    pubSubStarted = StartPubSub(Application.PubSubConnectionProvider);
                }

                // Without a running PubSub, the HasComponent reference from Server to
                // PublishSubscribe is removed.
                if (!pubSubStarted)
                {
                    this.CoreNodeManager.DeleteReference(
                        DefaultRequestContext,
                        ObjectIds.Server,
                        ReferenceTypeIds.HasComponent,
                        false,
                        ObjectIds.PublishSubscribe,
                        true);
                }

                // SynchronizationContext.Send dispatches synchronously. This call returns only
                // after the context has run the empty callback, so the context has processed work
                // once before m_running is set.
                m_synchronizationContext.Send(_ => { }, null);

                // From here on, attribute writes go through the internal client rather than
                // through direct model access.
                m_running = true;

                // initialize the server capabilities and server diagnostics.
                InternalClient.WriteAttribute(DefaultRequestContext, NormeTra.UaBase.VariableIds.Server_ServerCapabilities_LocaleIdArray, Attributes.Value, m_settings.AvailableLocaleIds);
                // The message context limits are published as UInt32 values, and continuation
                // point limits as UInt16 values.
                InternalClient.WriteAttribute(DefaultRequestContext, NormeTra.UaBase.VariableIds.Server_ServerCapabilities_ServerProfileArray, Attributes.Value, m_settings.AvailableServerProfiles);
                // In the default unchecked context, these casts wrap values that are too large.
                // For example, 70000 cast to UInt16 becomes 4464.
                InternalClient.WriteAttribute(DefaultRequestContext, NormeTra.UaBase.VariableIds.Server_ServerCapabilities_MaxArrayLength, Attributes.Value, (UInt32)MessageContext.MaxArrayLength);
                InternalClient.WriteAttribute(DefaultRequestContext, NormeTra.UaBase.VariableIds.Server_ServerCapabilities_MaxStringLength, Attributes.Value, (UInt32)MessageContext.MaxStringLength);
                InternalClient.WriteAttribute(DefaultRequestContext, NormeTra.UaBase.VariableIds.Server_ServerCapabilities_MaxByteStringLength, Attributes.Value, (UInt32)MessageContext.MaxByteStringLength);
                InternalClient.WriteAttribute(DefaultRequestContext, NormeTra.UaBase.VariableIds.Server_ServerCapabilities_MaxBrowseContinuationPoints, Attributes.Value, (UInt16)m_sessionLimits.MaxBrowseContinuationPoints);
                InternalClient.WriteAttribute(DefaultRequestContext, NormeTra.UaBase.VariableIds.Server_ServerCapabilities_MaxHistoryContinuationPoints, Attributes.Value, (UInt16)m_sessionLimits.MaxHistoryContinuationPoints);
                InternalClient.WriteAttribute(DefaultRequestContext, NormeTra.UaBase.VariableIds.Server_ServerCapabilities_MaxMonitoredItemsQueueSize, Attributes.Value, subscriptionLimits.MaxDataValueQueueSize);
                // MaxMonitoredItems is derived as the per-call limit multiplied by the
                // subscription limit. For example, 1000 items per call and 100 subscriptions give
                // 100000.
                InternalClient.WriteAttribute(DefaultRequestContext, NormeTra.UaBase.VariableIds.Server_ServerCapabilities_MaxMonitoredItems, Attributes.Value, m_sessionLimits.MaxMonitoredItemsPerCall * subscriptionLimits.MaxSubscriptionCount);
                InternalClient.WriteAttribute(DefaultRequestContext, NormeTra.UaBase.VariableIds.Server_ServerCapabilities_MaxQueryContinuationPoints, Attributes.Value, (UInt16)m_sessionLimits.MaxQueryContinuationPoints);
                InternalClient.WriteAttribute(DefaultRequestContext, NormeTra.UaBase.VariableIds.Server_ServerCapabilities_MaxSelectClauseParameters, Attributes.Value, (UInt32)MessageContext.MaxArrayLength);
                InternalClient.WriteAttribute(DefaultRequestContext, NormeTra.UaBase.VariableIds.Server_ServerCapabilities_MaxSessions, Attributes.Value, m_sessionLimits.MaxSessionCount);
                InternalClient.WriteAttribute(DefaultRequestContext, NormeTra.UaBase.VariableIds.Server_ServerCapabilities_MaxSubscriptions, Attributes.Value, subscriptionLimits.MaxSubscriptionCount);
                InternalClient.WriteAttribute(DefaultRequestContext, NormeTra.UaBase.VariableIds.Server_ServerCapabilities_MaxSubscriptionsPerSession, Attributes.Value, subscriptionLimits.MaxSubscriptionsPerSession);
                InternalClient.WriteAttribute(DefaultRequestContext, NormeTra.UaBase.VariableIds.Server_ServerCapabilities_MaxWhereClauseParameters, Attributes.Value, (UInt32)MessageContext.MaxArrayLength);
                InternalClient.WriteAttribute(DefaultRequestContext, NormeTra.UaBase.VariableIds.Server_ServerCapabilities_MaxMonitoredItemsPerSubscription, Attributes.Value, subscriptionLimits.MaxMonitoredItemsPerSubscription);
                InternalClient.WriteAttribute(DefaultRequestContext, NormeTra.UaBase.VariableIds.Server_ServerCapabilities_OperationLimits_MaxMonitoredItemsPerCall, Attributes.Value, m_sessionLimits.MaxMonitoredItemsPerCall);
                InternalClient.WriteAttribute(DefaultRequestContext, NormeTra.UaBase.VariableIds.Server_ServerCapabilities_OperationLimits_MaxNodesPerBrowse, Attributes.Value, m_sessionLimits.MaxNodesPerBrowse);
                InternalClient.WriteAttribute(DefaultRequestContext, NormeTra.UaBase.VariableIds.Server_ServerCapabilities_OperationLimits_MaxNodesPerHistoryReadData, Attributes.Value, m_sessionLimits.MaxNodesPerHistoryDataRead);
                InternalClient.WriteAttribute(DefaultRequestContext, NormeTra.UaBase.VariableIds.Server_ServerCapabilities_OperationLimits_MaxNodesPerHistoryReadEvents, Attributes.Value, m_sessionLimits.MaxNodesPerHistoryEventRead);
                InternalClient.WriteAttribute(DefaultRequestContext, NormeTra.UaBase.VariableIds.Server_ServerCapabilities_OperationLimits_MaxNodesPerHistoryUpdateData, Attributes.Value, m_sessionLimits.MaxNodesPerHistoryDataUpdate);
                InternalClient.WriteAttribute(DefaultRequestContext, NormeTra.UaBase.VariableIds.Server_ServerCapabilities_OperationLimits_MaxNodesPerHistoryUpdateEvents, Attributes.Value, m_sessionLimits.MaxNodesPerHistoryEventUpdate);
                InternalClient.WriteAttribute(DefaultRequestContext, NormeTra.UaBase.VariableIds.Server_ServerCapabilities_OperationLimits_MaxNodesPerMethodCall, Attributes.Value, m_sessionLimits.MaxNodesPerMethodCall);
                InternalClient.WriteAttribute(DefaultRequestContext, NormeTra.UaBase.VariableIds.Server_ServerCapabilities_OperationLimits_MaxNodesPerNodeManagement, Attributes.Value, m_sessionLimits.MaxNodesPerNodeManagement);
                InternalClient.WriteAttribute(DefaultRequestContext, NormeTra.UaBase.VariableIds.Server_ServerCapabilities_OperationLimits_MaxNodesPerRead, Attributes.Value, m_sessionLimits.MaxNodesPerRead);
                InternalClient.WriteAttribute(DefaultRequestContext, NormeTra.UaBase.VariableIds.Server_ServerCapabilities_OperationLimits_MaxNodesPerRegisterNodes, Attributes.Value, m_sessionLimits.MaxNodesPerRegisterNodes);
                InternalClient.WriteAttribute(DefaultRequestContext, NormeTra.UaBase.VariableIds.Server_ServerCapabilities_OperationLimits_MaxNodesPerTranslateBrowsePathsToNodeIds, Attributes.Value, m_sessionLimits.MaxNodesPerTranslateBrowsePathsToNodeIds);
                InternalClient.WriteAttribute(DefaultRequestContext, NormeTra.UaBase.VariableIds.Server_ServerCapabilities_OperationLimits_MaxNodesPerWrite, Attributes.Value, m_sessionLimits.MaxNodesPerWrite);
                // SetSubscriptionDurable is first marked not executable, then its node is deleted
                // a few lines below.
                InternalClient.WriteAttribute(DefaultRequestContext, NormeTra.UaBase.MethodIds.Server_SetSubscriptionDurable, Attributes.Executable, false);
                // These nodes are removed from the address space, along with related nodes as the
                // final true argument requests.
                m_rootNodeManager.DeleteNode(DefaultRequestContext, NormeTra.UaBase.VariableIds.Server_ServerDiagnostics_SamplingIntervalDiagnosticsArray, true);
                m_rootNodeManager.DeleteNode(DefaultRequestContext, NormeTra.UaBase.VariableIds.Server_LocalTime, true);
                m_rootNodeManager.DeleteNode(DefaultRequestContext, NormeTra.UaBase.MethodIds.Server_SetSubscriptionDurable, true);
                m_rootNodeManager.DeleteNode(DefaultRequestContext, NormeTra.UaBase.VariableIds.Server_UrisVersion, true);
                
                // there is no secure element.
                InternalClient.WriteAttribute(DefaultRequestContext, NormeTra.UaBase.VariableIds.ServerConfiguration_HasSecureElement, Attributes.Value, false);

                // make the enabled flag read-only.
                InternalClient.WriteAttribute(DefaultRequestContext, VariableIds.Server_ServerDiagnostics_EnabledFlag, Attributes.AccessLevel, (byte)1);
                // UserAccessLevel is given the same value as AccessLevel, so users get the same
                // access to the flag as the server-level setting allows.
                InternalClient.WriteAttribute(DefaultRequestContext, VariableIds.Server_ServerDiagnostics_EnabledFlag, Attributes.UserAccessLevel, (byte)1);

                // this will start gathering information.
                InternalClient.WriteAttribute(DefaultRequestContext, VariableIds.Server_ServerDiagnostics_EnabledFlag, Attributes.Value, true);

                // Aggregates are registered once the aggregate manager exists and the address
                // space is fully set up.
                OnRegisterAggregates();

                // create the pre-authentication queue.
                m_preAuthenticatedRequestsQueue = new JobQueue<IEndpointIncomingRequest>(ThreadPool);
                // The queue holds twice the session limit. The multiplication is done in long and
                // then capped at Int32.MaxValue, so for example 100 sessions give 200, and a limit
                // above about 1.07 billion gives Int32.MaxValue.
                m_preAuthenticatedRequestsQueue.MaxCount = (Int32)Math.Min(m_sessionLimits.MaxSessionCount * 2L, Int32.MaxValue);
            }
            finally
            {
                #region Trace
                if (TraceServerModuleInfo.IncludeProgramFlow)
                {
                    TraceServerModuleInfo.ProgramFlow("<= ServerManager.OnServerStarting");
                }
                #endregion
            }
        }

        /// <summary>
        /// This is a thin guard around CoreNodeManager.AddNodePermissions that accepts node ids
        /// from namespaces 0 and 1 only.
        /// </summary>
        protected void AddNodePermissions(NodeId nodeId, RolePermissionTypeCollection permissions, bool recursive)
        {
            #region Trace
            if (TraceServerModuleInfo.IncludeInterfaceCall)
            {
                TraceServerModuleInfo.InterfaceCall("=> ServerManager.AddNodePermissions");
            }
            #endregion

            // The interface-call trace pair is logged in try/finally, so the exit line appears
            // even when the namespace check throws.
            try
            {
                // Any other namespace index is rejected. For example, a NodeId in namespace 2 logs
                // a warning when warning tracing is on, and then throws.
                if (nodeId.NamespaceIndex != 0 && nodeId.NamespaceIndex != 1)
                {
                    string message = $"ServerManager.AddNodePermissions not supported for Namespace {nodeId.NamespaceIndex}";
                    #region Trace
                    if (TraceServerModuleInfo.IncludeWarning)
                    {
                        TraceServerModuleInfo.Warning(message);
                    }
                    #endregion

                    // The same message is used for both the warning trace and the exception.
                    throw new System.NotSupportedException(message);
                }

                // The recursive flag is passed through unchanged to CoreNodeManager.
                CoreNodeManager.AddNodePermissions(nodeId, permissions, recursive);
            }
            finally
            {
                #region Trace
                if (TraceServerModuleInfo.IncludeInterfaceCall)
                {
                    TraceServerModuleInfo.InterfaceCall("<= ServerManager.AddNodePermissions");
                }
                #endregion
            }
        }
        /// <summary>
        /// Set the Redundancy Capabilities of this Server.
        /// Sets the NonTransparent redundancy type, or removes the redundant server array if None or Transparent is configured.
        /// </summary>
        private void SetServerRedundancyCapabilities()
        {
            // The RedundantServerArray node is kept only for the four non-transparent modes. A
            // missing redundancy setting, None or Transparent all lead to its deletion.
            bool redundantServerArrayUsed = false;

            // The null check comes first, so missing redundancy settings never reach the
            // RedundancySupport pattern.
            if ((m_settings.RedundancyCapabilities != null) &&
                (m_settings.RedundancyCapabilities.RedundancySupport
                    is RedundancySupport.Cold
                    or RedundancySupport.Warm
                    or RedundancySupport.Hot
                    or RedundancySupport.HotAndMirrored))
            {
                redundantServerArrayUsed = true;
            }

            // The array is set up only in the non-transparent case. Otherwise, the node is deleted
            // along with related nodes, as the true argument requests.
            if (redundantServerArrayUsed)
            {
                // initialize redundant server array when Server is NonTransparrent Redundancy.
                SetNonTransparentRedundancyType();
            }
            else
            {
                // delete if not set and defined, if RedundancySupport is None or Transparent
                this.CoreNodeManager.DeleteNode(DefaultRequestContext, NormeTra.UaBase.VariableIds.Server_ServerRedundancy_RedundantServerArray, true);
            }
        }
    }
    #endregion
}
