/*
 * Drives the server's lifecycle and request routing as one part of the partial ServerManager
 * class. Start and Stop wrap the base implementations, attach secure channel audit handlers when
 * auditing is on, and raise ServerStarted or ServerStopped without letting handler exceptions
 * escape. DispatchRequest sorts each incoming request by its type id. Discovery requests go
 * through a pre-authenticated queue to OnDispatchPreAuthenticatedRequest, and session services get
 * a RequestContext and run in the thread pool through OnDispatchRequest. Any other type is
 * completed synchronously. Rejected requests update counters in the shared m_diagnostics object
 * under its lock.
 */
#region Using Directives

using System;
using System.Collections.Generic;
using System.Reflection;
using NormeTra.UaBase;
using NormeTra.UaServer;

#endregion

namespace NormeTra.UaServer
{
    /// <summary>
    /// The UA server manager.
    /// </summary>
    public partial class ServerManager : SessionServerBase, IServerMethods, IServerConfigurationMethods, Model.ITraceObjectMethods
    {
        #region Override Methods

        /// <summary>
        /// Called by the application base class when the application is starting.
        /// </summary>
        public override void Start(ApplicationInstanceBase application)
        {
            // The IncludeInterfaceCall check means the trace message is only built when
            // interface-call tracing is enabled. The matching exit trace sits in the finally
            // block, so it is written even if startup throws.
            if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall)
            {
                TraceBase<TraceServerModuleInfo>.InterfaceCall("=> ServerManager.Start");
            }

            try
            {
                // The base start runs first, so the listeners and IsAuditEnabled are consulted
                // only after base startup. If it throws, no audit handlers are attached and
                // ServerStarted is not raised.
                base.Start(application);

                // subscribe to events for secure channel auditing
                if (IsAuditEnabled)
                {
                    // Audit handlers are attached only if auditing is enabled at the moment Start
                    // runs. IsAuditEnabled is read live, but this method checks it once.
                    foreach (ITransportListener listener in m_listeners)
                    {
                        listener.SecureChannelOpened += Listener_SecureChannelOpened;
                        listener.SecureChannelClosed += Listener_SecureChannelClosed;
                    }
                }

                // notify the application.
                EventHandler handler = ServerStarted;

                // Copying the delegate to a local before the null check means a subscriber removed
                // on another thread between the check and the call cannot cause a null invocation.
                if (handler != null)
                {
                    try
                    {
                        // The event args are passed as null rather than EventArgs.Empty, so
                        // subscribers must not dereference their args parameter.
                        handler(this, null);
                    }
                    catch (Exception e)
                    {
                        // A subscriber exception is logged and swallowed, so a faulty handler
                        // cannot make Start fail after the server itself has started.
                        TraceBase<TraceServerModuleInfo>.Error(e, "Unexpected error raising ServerStarted event.");
                    }
                }
            }
            finally
            {
                if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall)
                {
                    TraceBase<TraceServerModuleInfo>.InterfaceCall("<= ServerManager.Start");
                }
            }
        }

        /// <summary>
        /// Initializes an event model that was created during a secure channel opened/closed event.
        /// </summary>
        /// <param name="model">The model.</param>
        /// <param name="e">The <see cref="SecureChannelData"/> that provides the data.</param>
        private void InitializeAuditEventModel(AuditChannelEventModel model, SecureChannelData e)
        {
            // Copies the fields that open and close audit events share from the channel data. The
            // open handler calls this before setting its extra fields, so nothing here overwrites
            // open-specific values.
            model.ActionTimeStamp = e.ActionTimeStamp;
            model.ClientAuditEntryId = e.ClientAuditEntryId;
            model.SecureChannelId = e.SecureChannelId;
            model.StatusCodeId = e.StatusCodeId;
            // ServerId comes from the application settings, not from the channel data, so every
            // channel audit event from this server carries the same ServerId.
            model.ServerId = Application.ApplicationSettings.ApplicationUri;
            // Severity is fixed at 100 for every secure channel audit event built here, whatever
            // the channel status.
            model.Severity = 100;
            model.Status = e.Status;
        }

        /// <summary>
        /// Builds an AuditChannelEventType event for a closed secure channel. The fixed message,
        /// user id and source name are set first, and InitializeAuditEventModel then fills in the
        /// channel fields. The event is created through FilterManager and handed to
        /// ReportChannelAuditEvent for admin-only delivery.
        /// </summary>
        private void Listener_SecureChannelClosed(object sender, CloseSecureChannelData e)
        {
            AuditChannelEventModel model = new AuditChannelEventModel();
            model.Message = "SecureChannel/CloseSecureChannel";
            model.ClientUserId = "System/CloseSecureChannel";
            model.SourceName = "SecureChannel/CloseSecureChannel";
            model.EventType = ObjectTypeIds.AuditChannelEventType;
            InitializeAuditEventModel(model, e);
            GenericEvent auditEvent = model.CreateEvent(FilterManager, true);
            ReportChannelAuditEvent(auditEvent);
        }

        /// <summary>
        /// Handles an opened channel like a close, but with AuditOpenSecureChannelEventModel. That
        /// model also records the client certificate and thumbprint, the request type, the
        /// requested lifetime, the security mode and the security policy.
        /// </summary>
        private void Listener_SecureChannelOpened(object sender, OpenSecureChannelData e)
        {
            AuditOpenSecureChannelEventModel model = new AuditOpenSecureChannelEventModel();
            model.Message = "SecureChannel/OpenSecureChannel";
            model.ClientUserId = "System/OpenSecureChannel";
            model.SourceName = "SecureChannel/OpenSecureChannel";
            model.EventType = ObjectTypeIds.AuditOpenSecureChannelEventType;
            InitializeAuditEventModel(model, e);
            model.ClientCertificate = e.ClientCertificate;
            model.ClientCertificateThumbprint = e.ClientThumbprint;
            model.RequestType = e.RequestType;
            model.RequestedLifetime = e.RequestedLifetime;
            model.SecurityMode = e.SecurityMode;
            // The model's SecurityPolicyUri is filled from the data's SecurityProfileUri field;
            // the two names differ but carry the same value here.
            model.SecurityPolicyUri = e.SecurityProfileUri;
            GenericEvent auditEvent = model.CreateEvent(FilterManager, true);
            ReportChannelAuditEvent(auditEvent);
        }

        /// <summary>
        /// Reports a SecureChannel audit event with administrative access restriction.
        /// </summary>
        private void ReportChannelAuditEvent(GenericEvent e)
        {
            // Role permissions are computed anew for every reported event, from the admin role
            // configuration against the currently effective role configurations. Changes to the
            // role setup therefore apply to the next audit event without re-subscribing.
            IRolePermissions rolePermissions = RolePermissions.Evaluate(GetAdminRoleConfiguration(), EffectiveRoleConfigurations);
            e.RolePermissions = rolePermissions;
            // The admin-only role permissions and EncryptionRequired are both attached before
            // ReportEvent, so the event is handed on with its access restriction already set.
            e.AccessRestriction = AccessRestrictionType.EncryptionRequired;

            // Set administrative access restriction

            ReportEvent(e);
        }

        /// <summary>
        /// Stops the server by closing all open connections and stopping the listeners.
        /// </summary>
        public override void Stop()
        {
            // Mirrors Start: entry and exit traces bracket the body, and the exit trace sits in
            // finally so it is written even when base.Stop throws.
            if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall)
            {
                TraceBase<TraceServerModuleInfo>.InterfaceCall("=> ServerManager.Stop");
            }

            try
            {
                // stop the server.
                base.Stop();

                // notify the application that the server has stopped.
                EventHandler handler = ServerStopped;

                // The handler is copied locally and invoked only after base.Stop returns. If
                // base.Stop throws, ServerStopped is not raised.
                if (handler != null)
                {
                    try
                    {
                        handler(this, null);
                    }
                    catch (Exception e)
                    {
                        // Subscriber exceptions are logged, not rethrown, so Stop still returns
                        // normally after the base shutdown.
                        TraceBase<TraceServerModuleInfo>.Error(e, "Unexpected error raising ServerStopped event.");
                    }
                }
            }
            finally
            {
                if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall)
                {
                    TraceBase<TraceServerModuleInfo>.InterfaceCall("<= ServerManager.Stop");
                }
            }
        }

        #endregion

        #region Events

        /// <summary>
        /// Fired after the server has stopped.
        /// </summary>
        public event EventHandler ServerStopped;

        /// <summary>
        /// Fired after the server has started.
        /// </summary>
        public event EventHandler ServerStarted;

        /// <summary>
        /// Fired after the server state has changed.
        /// </summary>
        public event ServerStateChangedEventHandler ServerStateChanged;

        /// <summary>
        /// Fired when an untrusted user certificate is encountered.
        /// </summary>
        public event UntrustedUserCertificateEventHandler UntrustedUserCertificate;
        #endregion

        #region Public Properties

        /// <summary>
        /// Gets the namespace table.
        /// </summary>
        public NamespaceTable NamespaceUris {
            // The namespace table is not stored in this class but read from MessageContext on each
            // access.
            get { return MessageContext.NamespaceUris; }
        }

        /// <summary>
        /// Gets the type manager.
        /// </summary>
        public TypeManager TypeManager {
            get { return m_typeManager; }
        }

        /// <summary>
        /// Gets the filter manager.
        /// </summary>
        public FilterManager FilterManager {
            get { return m_filterManager; }
        }

        /// <summary>
        /// Gets the scope mapper.
        /// </summary>
        public IScopeMapper ScopeMapper {
            get { return m_scopeMapper; }
        }

        /// <summary>
        /// Gets the user certificate checker.
        /// </summary>
        public ICertificateValidator UserCertificateValidator {
            get { return m_userCertificateValidator; }
        }

        /// <summary>
        /// Gets the AggregateManager
        /// </summary>
        public AggregateManager AggregateManager
        {
            get { return m_aggregateManager; }
        }

        /// <summary>
        /// Gets the SubscriptionManager
        /// </summary>
        public SubscriptionManager SubscriptionManager
        {
            get { return m_subscriptionManager; }
        }


        /// <summary>
        /// Gets a value indicating whether the communication server is running.
        /// </summary>
        public bool IsRunning {
            get { return m_running; }
        }

        /// <summary>
        /// Gets a value indicating a restart is in progress
        /// </summary>
        public bool IsRestartInProgress {get; private set;}
        /// <summary>
        /// Gets a value indicating if the address space is providing server auditing
        /// </summary>
        public bool IsAuditEnabled {
            // Auditing is read live from the server object's Auditing flag. Start consults it only
            // once, when deciding whether to attach the channel audit handlers.
            get { return m_serverObject.Auditing; }
        }

        /// <summary>
        /// Gets the default request context.
        /// </summary>
        public RequestContext DefaultRequestContext
        {
            get { return m_defaultRequestContext; }
        }

        /// <summary>
        /// Gets the diagnostics lock.
        /// </summary>
        /// <value>The diagnostics lock.</value>
        public object DiagnosticsLock
        {
            // The lock object and ServerDiagnostics are the same instance. Code that updates
            // diagnostics counters locks on it, as DispatchRequest does, so both properties must
            // keep returning m_diagnostics.
            get { return m_diagnostics; }
        }

        /// <summary>
        /// Gets the diagnostics for the server.
        /// </summary>
        /// <value>The diagnostics.</value>
        public ServerDiagnosticsModel ServerDiagnostics
        {
            get { return m_diagnostics; }
        }

        /// <summary>
        /// Gets the settings for the server.
        /// </summary>
        public ServerSettings Settings {
            get { return m_settings; }
        }

        /// <summary>
        /// Gets the certificate groups.
        /// </summary>
        public Dictionary<NodeId, CertificateGroupModel> CertificateGroups {
            // Returns the m_certificateGroups field itself rather than a copy, so changes made
            // through this property act on the server's own dictionary.
            get { return m_certificateGroups; }
        }

        /// <summary>
        /// Gets or sets the OPC UA node set assembly.
        /// </summary>
        public Assembly OpcUaNodeSetAssembly { get; set; }

        #endregion

        #region Protected Methods

        /// <summary>
        /// Dispatches a request received from a client.
        /// </summary>
        protected override void DispatchRequest(IEndpointIncomingRequest request)
        {
            // When set, the request is finished by request.CallSynchronously after the switch. It
            // is set only for unlisted request types and for node management or query services
            // that settings disable.
            bool synchronous = false;

            // A request that already carries a response is completed with Good at once, and none
            // of the routing below runs.
            if (request.Response != null)
            {
                request.OperationCompleted(request.Response, StatusCodes.Good);
                return;
            }

            try
            {
                uint id = (uint)request.Request.TypeId.Identifier;

                switch (id)
                {
                    case DataTypes.FindServersRequest:
                        {
                            // The header is validated before queuing. A bad header throws here and
                            // is answered by the ServiceFault built in the catch block, without
                            // entering the queue.
                            ValidateRequest(request.Request.RequestHeader);

                            // use an internal queue to dispatch the request to the request thread pool.
                            StatusCode status = m_preAuthenticatedRequestsQueue.TryEnqueue(request, OnDispatchPreAuthenticatedRequest);
                            // TryEnqueue reports a bad status instead of throwing when the request
                            // cannot be queued. The request is then completed immediately with
                            // that status, and a warning is traced if enabled.
                            if (status.IsBad())
                            {
                                request.OperationCompleted(request.Response, status);
                                if (TraceBase<TraceServerModuleInfo>.IncludeWarning)
                                {
                                    TraceBase<TraceServerModuleInfo>.Warning($"ServerManager.OnDispatchPreAuthenticatedRequest ({ToServiceType(request.Request.TypeId)}) aborted: {status}");
                                }
                            }
                            break;
                        }
                    // GetEndpoints follows the same path as FindServers: a header check, then the
                    // pre-authenticated queue, which later calls OnDispatchPreAuthenticatedRequest
                    // on the request thread pool.
                    case DataTypes.GetEndpointsRequest:
                        {
                            ValidateRequest(request.Request.RequestHeader);

                            // use an internal queue to dispatch the request to the request thread pool.
                            StatusCode status = m_preAuthenticatedRequestsQueue.TryEnqueue(request, OnDispatchPreAuthenticatedRequest);
                            if (status.IsBad())
                            {
                                request.OperationCompleted(request.Response, status);
                                if (TraceBase<TraceServerModuleInfo>.IncludeWarning)
                                {
                                    TraceBase<TraceServerModuleInfo>.Warning($"ServerManager.OnDispatchPreAuthenticatedRequest ({ToServiceType(request.Request.TypeId)}) aborted: {status}");
                                }
                            }
                            break;
                        }
                    case DataTypes.AddNodesRequest:
                    case DataTypes.DeleteNodesRequest:
                    case DataTypes.AddReferencesRequest:
                    case DataTypes.DeleteReferencesRequest:
                        {
                            // With node management disabled in settings, the request gets a
                            // ServiceFault with BadServiceUnsupported and is finished
                            // synchronously. Otherwise control jumps to the shared thread-pool
                            // case.
                            if (m_settings.DisableNodeManagementServices)
                            {
                                request.Response = new ServiceFault {
                                    ResponseHeader = new ResponseHeader { ServiceResult = StatusCodes.BadServiceUnsupported }
                                };
                                synchronous = true;
                                break;
                            }
                            // goto case is used because C# does not allow falling from one
                            // non-empty case block into the next; the request joins the
                            // ActivateSession group's path.
                            goto case DataTypes.ActivateSessionRequest;
                        }
                    case DataTypes.QueryFirstRequest:
                    case DataTypes.QueryNextRequest:
                        {
                            // Query services are gated the same way by DisableQueryServices, with
                            // the same BadServiceUnsupported response.
                            if (m_settings.DisableQueryServices)
                            {
                                request.Response = new ServiceFault {
                                    ResponseHeader = new ResponseHeader { ServiceResult = StatusCodes.BadServiceUnsupported }
                                };
                                synchronous = true;
                                break;
                            }
                            goto case DataTypes.ActivateSessionRequest;
                        }
                    case DataTypes.ActivateSessionRequest:
                    case DataTypes.PublishRequest:
                    case DataTypes.TransferSubscriptionsRequest:
                    case DataTypes.ReadRequest:
                    case DataTypes.RepublishRequest:
                    case DataTypes.ModifySubscriptionRequest:
                    case DataTypes.CreateMonitoredItemsRequest:
                    case DataTypes.ModifyMonitoredItemsRequest:
                    case DataTypes.SetMonitoringModeRequest:
                    case DataTypes.BrowseRequest:
                    case DataTypes.WriteRequest:
                    case DataTypes.BrowseNextRequest:
                    case DataTypes.TranslateBrowsePathsToNodeIdsRequest:
                    case DataTypes.HistoryReadRequest:
                    case DataTypes.HistoryUpdateRequest:
                    case DataTypes.CreateSubscriptionRequest:
                    case DataTypes.DeleteSubscriptionsRequest:
                    case DataTypes.SetPublishingModeRequest:
                    case DataTypes.SetTriggeringRequest:
                    case DataTypes.DeleteMonitoredItemsRequest:
                    case DataTypes.RegisterNodesRequest:
                    case DataTypes.UnregisterNodesRequest:
                    case DataTypes.CallRequest:
                    {
                        // The service type comes from the type id. The header is then validated,
                        // and a RequestContext is built from the header, incoming request, service
                        // type and secure channel context. Exceptions from these steps occur on
                        // the calling thread and reach the catch below.
                        ServiceType serviceType = ToServiceType(request.Request.TypeId);

                        ValidateRequest(request.Request.RequestHeader);
                        RequestContext context = CreateRequestContext(
                            request.Request.RequestHeader,
                            request,
                            serviceType,
                            request.SecureChannelContext);
                        // OnDispatchRequest later receives this context as its data on a pool
                        // thread, and the actual service work and its error handling happen there.
                        RunInThreadPool(OnDispatchRequest, context);
                        break;
                    }
                    // Any type id not listed above skips the thread pool and is handed to
                    // CallSynchronously after the switch.
                    default:
                    {
                        // these requests are handled synchronously.
                        synchronous = true;
                        break;
                    }
                }
            }
            catch (Exception e)
            {
                // Counters are updated under a lock on the same object that DiagnosticsLock
                // exposes, so other code can synchronise on it.
                lock (m_diagnostics)
                {
                    // Every failure adds to RejectedRequestsCount. An ActivateSession failure also
                    // counts as a rejected session, and a security error adds to the security
                    // variants. For example, a failed ActivateSession that is a security error
                    // raises all four counters by one.
                    bool isSessionRequest = (uint)request.Request.TypeId.Identifier == DataTypes.ActivateSessionRequest;
                    m_diagnostics.ServerDiagnosticsSummary.RejectedRequestsCount++;
                    if (isSessionRequest)
                        m_diagnostics.ServerDiagnosticsSummary.RejectedSessionCount++;
                    if (IsSecurityError(e))
                    {
                        m_diagnostics.ServerDiagnosticsSummary.SecurityRejectedRequestsCount++;
                        if (isSessionRequest)
                            m_diagnostics.ServerDiagnosticsSummary.SecurityRejectedSessionCount++;
                
                    }
                }

                // TranslateException turns the exception into a status code, honouring the
                // ReturnDiagnostics mask the client asked for.
                StatusCode statusCode = TranslateException((DiagnosticsMasks)request.Request.RequestHeader.ReturnDiagnostics, new StringCollection(), e);

                // create the fault.
                RequestHeader requestHeader = request.Request.RequestHeader;

                // The ServiceFault echoes the request handle so the client can match it to its
                // request, and is stamped with the current UTC time.
                ResponseHeader responseHeader = new ResponseHeader();
                StringTable stringTable = new StringTable();
                responseHeader.Timestamp = DateTime.UtcNow;
                responseHeader.RequestHandle = requestHeader.RequestHandle;
                responseHeader.ServiceResult = statusCode;

                // The diagnostic info is built with the requested mask while filling stringTable.
                // That table is then copied into the header's StringTable, so string indices in
                // the diagnostics resolve against the same response.
                responseHeader.ServiceDiagnostics = new DiagnosticInfo(statusCode, (DiagnosticsMasks)requestHeader.ReturnDiagnostics, true, stringTable);
                responseHeader.StringTable = new StringCollection(stringTable);

                var fault = new ServiceFault {
                    ResponseHeader = responseHeader
                };

                // The failed request is completed here with the translated status. synchronous is
                // still false on this path, so CallSynchronously is not reached.
                request.OperationCompleted(fault, statusCode);
            }

            // process request synchronously.
            if (synchronous)
            {
                // For disabled services this runs with the BadServiceUnsupported ServiceFault
                // already stored in request.Response.
                request.CallSynchronously();
            }
        }

        /// <summary>
        /// Call-back for dispatch of pre-authenticated requests to the request thread pool (FindServers and GetEndpoints so far).
        /// </summary>
        /// <param name="request"></param>
        private void OnDispatchPreAuthenticatedRequest(IEndpointIncomingRequest request)
        {
            // The queued request is checked again for an existing response when it reaches the
            // pool, and is completed with Good if one is set.
            if (request.Response != null)
            {
                request.OperationCompleted(request.Response, StatusCodes.Good);
                return;
            }

            try
            {
                uint id = (uint)request.Request.TypeId.Identifier;
                // DispatchRequest queues only FindServers and GetEndpoints for this callback, so
                // these are the only two cases.
                switch (id)
                {
                    case DataTypes.FindServersRequest:
                    {
                        // FindServers stores the response on the request and completes it itself
                        // through OnAsyncRequestComplete.
                        FindServers(request);
                        break;
                    }
                    case DataTypes.GetEndpointsRequest:
                    {
                        GetEndpoints(request);
                        break;
                    }
                }
            }
            catch (Exception e)
            {
                // Failures here update the same counters as in DispatchRequest except the session
                // counters, because the requests routed here are never ActivateSession.
                lock (m_diagnostics)
                {
                    m_diagnostics.ServerDiagnosticsSummary.RejectedRequestsCount++;
                    if (IsSecurityError(e))
                    {
                        m_diagnostics.ServerDiagnosticsSummary.SecurityRejectedRequestsCount++;
                    }
                }

                // The ServiceFault is built as in DispatchRequest: translated status, echoed
                // request handle, UTC timestamp, and diagnostics with their string table.
                StatusCode statusCode = TranslateException((DiagnosticsMasks)request.Request.RequestHeader.ReturnDiagnostics, new StringCollection(), e);

                // create the fault.
                RequestHeader requestHeader = request.Request.RequestHeader;

                ResponseHeader responseHeader = new ResponseHeader();
                StringTable stringTable = new StringTable();
                responseHeader.Timestamp = DateTime.UtcNow;
                responseHeader.RequestHandle = requestHeader.RequestHandle;
                responseHeader.ServiceResult = statusCode;

                responseHeader.ServiceDiagnostics = new DiagnosticInfo(statusCode, (DiagnosticsMasks)requestHeader.ReturnDiagnostics, true, stringTable);
                responseHeader.StringTable = new StringCollection(stringTable);

                var fault = new ServiceFault {
                    ResponseHeader = responseHeader
                };

                request.OperationCompleted(fault, statusCode);
            }
        }

        /// <summary>
        /// Called when the dispatch job is reached in the thread pool.
        /// </summary>
        /// <param name="data">The data.</param>
        /// <param name="statusCode">The status code.</param>
        protected void OnDispatchRequest(object data, StatusCode statusCode)
        {
            // The data object is the RequestContext that DispatchRequest passed to
            // RunInThreadPool.
            RequestContext context = (RequestContext)data;
            IEndpointIncomingRequest incoming = context.Incoming;

            // A request the client has already cancelled is dropped before validation, without
            // running the service.
            if (context.OperationStatus == StatusCodes.BadRequestCancelledByClient) return;

            // complete the operation if an error occurs.
            try
            {
                // validate the request.
                context.Session.ValidateRequestContext(context);

                // check if deadline has expired.
                if(context.OperationDeadline < Utils.GetTickCount())
                {
                    // The deadline is compared with the current tick count. A request that waited
                    // in the pool past its deadline fails with BadTimeout before any service
                    // starts, and the StatusException reaches OnAsyncRequestError below.
                    throw new StatusException(StatusCodes.BadTimeout);
                }

                // invoke service.
                switch (context.RequestType)
                {
                    // Each branch hands the context to its service method, which finishes the
                    // request. Any exception thrown synchronously from these calls is caught
                    // below.
                    case ServiceType.ActivateSession:
                    {
                        BeginActivateSession(context);
                        break;
                    }

                    case ServiceType.Browse:
                    {
                        BeginBrowse(context);
                        break;
                    }

                    case ServiceType.BrowseNext:
                    {
                        BeginBrowseNext(context);
                        break;
                    }

                    case ServiceType.TranslateBrowsePathsToNodeIds:
                    {
                        BeginTranslate(context);
                        break;
                    }

                    case ServiceType.Read:
                    {
                        BeginRead(context);
                        break;
                    }

                    case ServiceType.Write:
                    {
                        BeginWrite(context);
                        break;
                    }

                    case ServiceType.Call:
                    {
                        BeginCall(context);
                        break;
                    }

                    case ServiceType.HistoryRead:
                    {
                        BeginHistoryRead(context);
                        break;
                    }

                    case ServiceType.HistoryUpdate:
                    {
                        BeginHistoryUpdate(context);
                        break;
                    }

                    case ServiceType.Publish:
                    {
                        BeginPublish(context);
                        break;
                    }

                    case ServiceType.CreateSubscription:
                    {
                        CreateSubscription(context);
                        break;
                    }

                    case ServiceType.ModifySubscription:
                    {
                        ModifySubscription(context);
                        break;
                    }

                    case ServiceType.DeleteSubscriptions:
                    {
                        DeleteSubscription(context);
                        break;
                    }

                    case ServiceType.TransferSubscriptions:
                    {
                        TransferSubscriptions(context);
                        break;
                    }

                    case ServiceType.Republish:
                    {
                        Republish(context);
                        break;
                    }

                    case ServiceType.SetTriggering:
                    {
                        SetTriggering(context);
                        break;
                    }

                    case ServiceType.CreateMonitoredItems:
                    {
                        BeginCreateMonitoredItems(context);
                        break;
                    }

                    case ServiceType.ModifyMonitoredItems:
                    {
                        BeginModifyMonitoredItems(context);
                        break;
                    }

                    case ServiceType.DeleteMonitoredItems:
                    {
                        BeginDeleteMonitoredItems(context);
                        break;
                    }

                    case ServiceType.SetMonitoringMode:
                    {
                        BeginSetMonitoringMode(context);
                        break;
                    }

                    case ServiceType.SetPublishingMode:
                    {
                        SetPublishingMode(context);
                        break;
                    }

                    case ServiceType.RegisterNodes:
                    {
                        RegisterNodes(context);
                        break;
                    }

                    case ServiceType.UnregisterNodes:
                    {
                        UnregisterNodes(context);
                        break;
                    }

                    case ServiceType.QueryFirst:
                    {
                        // The query services also receive the incoming request alongside the
                        // context.
                        BeginQueryFirst(context, incoming);
                        break;
                    }

                    case ServiceType.QueryNext:
                    {
                        BeginQueryNext(context, incoming);
                        break;
                    }

                    case ServiceType.AddNodes:
                    {
                        AddNodes(context);
                        break;
                    }

                    case ServiceType.DeleteNodes:
                    {
                        DeleteNodes(context);
                        break;
                    }

                    case ServiceType.AddReferences:
                    {
                        AddReferences(context);
                        break;
                    }

                    case ServiceType.DeleteReferences:
                    {
                        DeleteReferences(context);
                        break;
                    }
                }
            }
            catch (Exception e)
            {
                // Validation errors, timeouts and synchronous service failures all end up here
                // with the context and the incoming request.
                OnAsyncRequestError(context, incoming, false, e);
            }
        }


        #endregion

        #region Public Properties

        /// <summary>
        /// Gets the session manager.
        /// </summary>
        public SessionManager SessionManager
        {
            get { return m_sessionManager; }
        }

        /// <summary>
        /// Gets the translation manager.
        /// </summary>
        public ITranslationManager TranslationManager
        {
            get { return m_translationManager; }
        }

        /// <summary>
        /// Gets the resource manager.
        /// </summary>
        public ResourceManager ResourceManager
        {
            // The as cast yields null when the translation manager is not a ResourceManager, so
            // callers of this property must handle null.
            get { return m_translationManager as ResourceManager; }
        }

        /// <summary>
        /// Gets the root node manager
        /// </summary>
        public RootNodeManager RootNodeManager
        {
            get {
                return m_rootNodeManager;
            }
        }

        /// <summary>
        /// Gets the core node manager
        /// </summary>
        public BaseNodeManager CoreNodeManager
        {
            get
            {
                // Reads through the root node manager on each access, so it returns whatever
                // CoreNodeManager the root manager currently holds.
                return m_rootNodeManager.CoreNodeManager;
            }
        }

        /// <summary>
        /// Sets the Get History Event Handle Handler for the Core Node manager
        /// </summary>
        /// <param name="handler">The handler to use.</param>
        public void SetGetHistoryEventHandleOverride(GetHistoryEventHandleEventHandler handler)
        {
            ((CoreNodeManager)m_rootNodeManager.CoreNodeManager).SetGetHistoryEventHandleOverride(handler);
        }

        /// <summary>
        /// Gets a new unique id for the session.
        /// </summary>
        public uint NextUniqueId
        {
            // Reading this property passes m_nextId by reference to Utils.IncrementIdentifier. It
            // is therefore a call acting on the shared counter, not a plain field read.
            get { return Utils.IncrementIdentifier(ref m_nextId); }
        }

        /// <summary>
        /// Gets the internal client.
        /// </summary>
        public ServerInternalClient InternalClient
        {
            get { return m_internalClient; }
        }

        #endregion

        #region Public Methods

        /// <summary>
        /// Validates a monitored item create/modify request.
        /// </summary>
        /// <remarks>
        /// Sets the queue size to a valid value.
        /// </remarks>
        /// <param name="context">The context.</param>
        /// <param name="nodeHandle">The handle of the node being monitored.</param>
        /// <param name="itemToMonitor">The item to monitor.</param>
        /// <param name="parameters">The parameters.</param>
        /// <param name="metadata">Metadata of the node to monitor if already present. Null otherwise.</param>
        /// <returns></returns>
        public DataMonitoringResult ValidateDataMonitoringRequest(
            RequestContext context,
            NodeAttributeHandle nodeHandle,
            ReadValueId itemToMonitor,
            MonitoringParameters parameters,
            NodeMetadata metadata)
        {
            // The client handle, discard policy and sampling interval are copied as requested;
            // only the queue size is revised. Every later rule returns early with a bad
            // StatusCode, so the first failing check decides the status.
            DataMonitoringResult validationResult = new DataMonitoringResult();

            validationResult.ClientHandle = parameters.ClientHandle;

            // apply the maximum queue length.
            if (Application.ApplicationSettings.SubscriptionSettings != null &&
                Application.ApplicationSettings.SubscriptionSettings.MaxDataValueQueueSize != 0 &&
                parameters.QueueSize > Application.ApplicationSettings.SubscriptionSettings.MaxDataValueQueueSize)
            {
                // A maximum of zero or missing SubscriptionSettings means no cap. For example,
                // with a maximum of 100, a requested size of 500 becomes 100 while 50 stays 50;
                // with a maximum of 0, 500 is kept.
                validationResult.RevisedQueueSize = Application.ApplicationSettings.SubscriptionSettings.MaxDataValueQueueSize;
            }
            else
            {
                validationResult.RevisedQueueSize = parameters.QueueSize;
            }

            validationResult.DiscardOldest = parameters.DiscardOldest;

            validationResult.RevisedSamplingInterval = parameters.SamplingInterval;

            // set SdkMustApplyFilter to true to ensure filters are applied in case there
            // is a user built NodeManager that doesn't do it itself.
            validationResult.SdkMustApplyFilter = true;

            // Without caller metadata, NodeClass and DataType are fetched through the internal
            // client using the default request context rather than the caller's. A node that
            // yields no metadata gives BadNodeIdUnknown.
            if (metadata == null)
            {
                // fetch the metadata that is needed to validate the request.
                metadata = m_internalClient.GetNodeMetadata(m_defaultRequestContext, nodeHandle, NodeMetadataMask.NodeClass | NodeMetadataMask.DataType, NodeClass.Unspecified);
                if (metadata == null)
                {
                    validationResult.StatusCode = StatusCodes.BadNodeIdUnknown;
                    return validationResult;
                }
            }

            // check that the attribute is valid for the node class.
            if (itemToMonitor != null)
            {
                // Attributes.IsValid rejects an attribute id that the node's class does not
                // define, giving BadAttributeIdInvalid.
                if (!Attributes.IsValid(metadata.NodeClass, itemToMonitor.AttributeId))
                {
                    validationResult.StatusCode = StatusCodes.BadAttributeIdInvalid;
                    return validationResult;
                }
            }

            // get the filter
            DataChangeFilter datachangeFilter = ExtensionObject.GetObject<DataChangeFilter>(parameters.Filter);
            // The filter is read as a DataChangeFilter first and tried as an AggregateFilter only
            // when that yields null. So at most one of the two is non-null, and at most one filter
            // block below runs.
            AggregateFilter aggregateFilter = datachangeFilter == null ? ExtensionObject.GetObject<AggregateFilter>(parameters.Filter) : null;

            // parse the index range.
            NumericRange indexRange = NumericRange.Empty;
            // Both keep their empty defaults when itemToMonitor is null. That is what keeps the
            // index range and encoding checks below from touching a null itemToMonitor.
            QualifiedName dataEncoding = null;

            if (itemToMonitor != null)
            {
                // An index range is accepted only on the Value attribute. A range on any other
                // attribute gives BadIndexRangeInvalid before parsing, and a parse failure is
                // turned into the status code from the exception.
                if (!String.IsNullOrEmpty(itemToMonitor.IndexRange))
                {
                    // index range can only be applied to value attribute.
                    if (itemToMonitor.AttributeId != Attributes.Value)
                    {
                        validationResult.StatusCode = StatusCodes.BadIndexRangeInvalid;
                        return validationResult;
                    }
                    try
                    {
                        indexRange = NumericRange.Parse(itemToMonitor.IndexRange);
                    }
                    catch (Exception e)
                    {
                        validationResult.StatusCode = new StatusCode(e);
                        return validationResult;
                    }
                }

                // get the data encoding
                dataEncoding = itemToMonitor.DataEncoding;
            }

            // check that index range is supported.
            if (!indexRange.IsEmpty)
            {
                // check that the node can return values.
                if (itemToMonitor.AttributeId != Attributes.Value && itemToMonitor.AttributeId != Attributes.ArrayDimensions)
                {
                    validationResult.StatusCode = StatusCodes.BadIndexRangeNoData;
                    return validationResult;
                }

                // check if the node has an array value.
                if (metadata.ValueRank == ValueRanks.Scalar)
                {
                    // A scalar node still accepts an index range if its built-in type is String or
                    // ByteString, whose elements are characters or bytes; any other scalar type
                    // gives BadIndexRangeNoData. For example, a scalar Int32 with range "0:2" is
                    // rejected, while a scalar String with "0:2" passes.
                    switch (TypeUtils.GetBuiltInType(metadata.DataTypeId, TypeManager))
                    {
                        case BuiltInType.String:
                        case BuiltInType.ByteString:
                        {
                            break;
                        }

                        default:
                        {
                            validationResult.StatusCode = StatusCodes.BadIndexRangeNoData;
                            return validationResult;
                        }
                    }
                }
            }

            // check that data encoding is a valid string.
            if (!QualifiedName.IsNull(dataEncoding))
            {
                // A data encoding is allowed only on Value. Its namespace index must exist in the
                // namespace table, so index 5 with three registered namespaces gives
                // BadDataEncodingUnsupported. The node's data type must also be a Structure
                // subtype or BaseDataType.
                if (itemToMonitor.AttributeId != Attributes.Value)
                {
                    validationResult.StatusCode = StatusCodes.BadDataEncodingInvalid;
                    return validationResult;
                }

                if (dataEncoding.NamespaceIndex >= NamespaceUris.Count)
                {
                    validationResult.StatusCode = StatusCodes.BadDataEncodingUnsupported;
                    return validationResult;
                }

                // check if the node is capable of encoding the data.
                if (!TypeManager.IsTypeOf(metadata.DataTypeId, DataTypeIds.Structure) &&
                    metadata.DataTypeId != DataTypeIds.BaseDataType)
                {
                    validationResult.StatusCode = StatusCodes.BadDataEncodingInvalid;
                    return validationResult;
                }
            }

            // Only a percent deadband reads the EURange; otherwise this stays null.
            NormeTra.UaBase.Range euRange = null;

            // check that filter is valid
            if (datachangeFilter != null)
            {
                // check that the node has a value.
                if (nodeHandle.AttributeId != Attributes.Value)
                {
                    validationResult.StatusCode = StatusCodes.BadFilterNotAllowed;
                    return validationResult;
                }

                // check if deadband is supported.
                if (datachangeFilter.DeadbandType < (uint)DeadbandType.None || datachangeFilter.DeadbandType > (uint)DeadbandType.Percent)
                {
                    // Deadband types outside the None to Percent range, compared as uint, are
                    // rejected as unsupported.
                    validationResult.StatusCode = StatusCodes.BadMonitoredItemFilterUnsupported;
                    return validationResult;
                }

                if (datachangeFilter.DeadbandType != (uint)DeadbandType.None)
                {
                    // Any deadband other than None needs a numeric built-in data type; for
                    // example, a String node with an absolute deadband gets BadFilterNotAllowed.
                    if (!TypeUtils.IsNumericType(TypeUtils.GetBuiltInType(metadata.DataTypeId, TypeManager)))
                    {
                        validationResult.StatusCode = StatusCodes.BadFilterNotAllowed;
                        return validationResult;
                    }
                }

                // check if percent deadband is supported.
                if (datachangeFilter.DeadbandType == (uint)DeadbandType.Percent)
                {
                    // Percent values must lie in 0 to 100 inclusive: 100 passes, while -1 or 100.5
                    // gives BadDeadbandFilterInvalid.
                    if (datachangeFilter.DeadbandValue < 0 || datachangeFilter.DeadbandValue > 100)
                    {
                        validationResult.StatusCode = StatusCodes.BadDeadbandFilterInvalid;
                        return validationResult;
                    }

                    // The EURange is read from the node's EURange child with the caller's context.
                    // A percent deadband is relative to that range, so a node without one gets
                    // BadMonitoredItemFilterUnsupported; otherwise the range is kept in
                    // FilterData.
                    euRange = m_internalClient.ReadValue<NormeTra.UaBase.Range>(context, nodeHandle.NodeId, "EURange", null);

                    if (euRange == null)
                    {
                        validationResult.StatusCode = StatusCodes.BadMonitoredItemFilterUnsupported;
                        return validationResult;
                    }

                    validationResult.FilterData = euRange;
                }

                // The filter is stored only after every check passed. For a None or absolute
                // deadband, FilterData stays unset.
                validationResult.Filter = datachangeFilter;
            }

            // check that filter is valid
            // OPCF Errata 0072: http://www.opcfoundation.org/errata/OPCF-AE-EA-AC-DA/OPCF-AE-EA-AC-DA_v1.05-RC1_2011-08-30.htm
            // AggregateFilter cannot be applied to a monitoredItem unless the monitored attribute is value.
            if (aggregateFilter != null)
            {
                // check that the node has a value.
                if (nodeHandle.AttributeId != Attributes.Value)
                {
                    validationResult.StatusCode = StatusCodes.BadFilterNotAllowed;
                    return validationResult;
                }

                // Check if the data type is numeric.
                if (!TypeUtils.IsNumericType(TypeUtils.GetBuiltInType(metadata.DataTypeId, TypeManager)))
                {
                    // Aggregates need a numeric data type. A non-numeric one gives
                    // BadMonitoredItemFilterInvalid, unlike the BadFilterNotAllowed used for
                    // deadbands.
                    validationResult.StatusCode = StatusCodes.BadMonitoredItemFilterInvalid;
                    return validationResult;
                }

                // check if the aggregate is supported.
                if (!AggregateManager.IsSupported(aggregateFilter.AggregateType))
                {
                    validationResult.StatusCode = StatusCodes.BadAggregateNotSupported;
                    return validationResult;
                }

                // read HA configuration
                validationResult.FilterData = m_internalClient.ReadValue<bool>(context, nodeHandle.NodeId, new QualifiedName[] { "HA Configuration", "Stepped" }, false);

                // FilterData holds the boolean read from the node's HA Configuration/Stepped path,
                // with false passed as the default for the read, and the aggregate filter is
                // stored as Filter.
                validationResult.Filter = aggregateFilter;
            }

            // StatusCode is assigned only on the failure paths above, so a successful result keeps
            // the value it was created with.
            return validationResult;
        }
        #endregion

        #region Service Handlers

        /// <summary>
        /// Handles a FindServers request.
        /// </summary>
        private void FindServers(IEndpointIncomingRequest incoming)
        {
            // Runs on a pool thread from OnDispatchPreAuthenticatedRequest, which only routes
            // FindServers requests here, so the cast matches the type id already checked.
            FindServersRequest request = (FindServersRequest)incoming.Request;

            if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall)
            {
                TraceBase<TraceServerModuleInfo>.InterfaceCall("=> ServerManager.FindServers");
                // Request parameters are traced only at interface-call level, and the locale and
                // server URI collections are wrapped in Variant for formatting.
                TraceBase<TraceServerModuleInfo>.InterfaceCall("EndpointUrl={0}", request.EndpointUrl);
                TraceBase<TraceServerModuleInfo>.InterfaceCall("LocaleIds={0}", new Variant(request.LocaleIds));
                TraceBase<TraceServerModuleInfo>.InterfaceCall("ServerUris={0}", new Variant(request.ServerUris));
            }

            try
            {
                // construct response.
                ApplicationDescriptionCollection servers = new ApplicationDescriptionCollection();

                // validate request header.
                ValidateRequest(request.RequestHeader);

                // parse endpoint url.
                Uri parsedEndpointUrl = null;

                // A malformed or relative EndpointUrl leaves parsedEndpointUrl null instead of
                // throwing, and that null is passed on to GetApplicationDescription.
                if (Uri.IsWellFormedUriString(request.EndpointUrl, UriKind.Absolute))
                {
                    parsedEndpointUrl = new Uri(request.EndpointUrl);
                }

                // loop through endpoints
                Dictionary<string, ApplicationDescription> applications = new Dictionary<string, ApplicationDescription>();
                // Several endpoints can belong to one server application. The dictionary keyed by
                // ApplicationUri keeps only the first endpoint seen for each URI, so each
                // application is listed once.
                foreach (EndpointDescription ep in Application.Endpoints)
                {
                    if (applications.ContainsKey(ep.Server.ApplicationUri)) {
                        continue;
                    }
                    
                    // A null or empty ServerUris list matches every application; otherwise the URI
                    // must equal one entry exactly, compared ordinally. For example, ServerUris
                    // ["A"] with endpoints for applications A and B returns only A.
                    bool applicationAdded = (request.ServerUris == null) || (request.ServerUris.Count == 0);

                    if (!applicationAdded)
                    {
                        for (int ii = 0; ii < request.ServerUris.Count; ii++)
                        {
                            if (request.ServerUris[ii] == ep.Server.ApplicationUri)
                            {
                                applicationAdded = true;
                                break;
                            }
                        }
                    }

                    if (applicationAdded)
                    {
                        // The application name is translated into the client's requested locales
                        // before the description is built.
                        ApplicationDescription application = GetApplicationDescription(
                            parsedEndpointUrl,
                            ep.Server,
                            TranslationManager.Translate(request.LocaleIds, ep.Server.ApplicationName));

                        applications.Add(application.ApplicationUri, application);
                    }
                }
                
                // move content from dictionary to list
                servers.AddRange(applications.Values);
                
                // return response.
                ResponseHeader responseHeader = CreateResponse(request.RequestHeader, StatusCodes.Good);

                // The response is stored on the incoming request before OnAsyncRequestComplete.
                // Any exception before this point propagates to OnDispatchPreAuthenticatedRequest,
                // which answers with a ServiceFault.
                FindServersResponse response = new FindServersResponse {
                    Servers = servers,
                    ResponseHeader = responseHeader
                };

                incoming.Response = response;

                OnAsyncRequestComplete(incoming, false);
            }
            finally
            {
                // The finally block only writes the exit trace; it neither catches exceptions nor
                // completes the request.
                if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall)
                {
                    TraceBase<TraceServerModuleInfo>.InterfaceCall("<= ServerManager.FindServers");
                }
            }
        }
        #endregion
    }
}
