/*
 * Serves the node-management requests that delete nodes, add references and delete references,
 * starts QueryFirst queries, and builds the scope mapper, translation manager and user certificate
 * validator that the server uses. Each node-management handler reads its request from
 * context.Incoming and rejects an empty list or one longer than
 * m_sessionLimits.MaxNodesPerNodeManagement. It then hands each item, one at a time, to
 * RootNodeManager and collects one StatusCode per item in request order. It finishes by building
 * diagnostics, setting the response and completing through OnAsyncRequestComplete. QueryFirst
 * resolves a view handle and a query handle, stores them in a continuation point and starts an
 * asynchronous query whose result arrives in OnQueryFirstComplete. The user certificate validator
 * sends its validation errors to the UntrustedUserCertificate event, whose handler decides whether
 * a certificate is accepted and whether it is stored.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using NormeTra.UaBase;

namespace NormeTra.UaServer
{
    public partial class ServerManager : NormeTra.UaBase.SessionServerBase, IServerMethods, IServerConfigurationMethods, NormeTra.UaServer.Model.ITraceObjectMethods
    {
        #region Method Call

        /// <summary>
        /// Handles a DeleteNodes request by deleting each listed node through RootNodeManager, and
        /// sets a DeleteNodesResponse on the incoming request. The empty and too-many checks throw
        /// before the try block, so those StatusExceptions reach the caller instead of going
        /// through OnAsyncRequestError.
        /// </summary>
        private void DeleteNodes(RequestContext context)
        {
            NormeTra.UaBase.IEndpointIncomingRequest request = context.Incoming;
            NormeTra.UaBase.DiagnosticInfoCollection diagnosticInfos = null;
            // The cast assumes the dispatcher routes only DeleteNodesRequest messages here; any
            // other request type throws InvalidCastException before any node is touched.
            NormeTra.UaBase.DeleteNodesRequest deleteNodesRequest = (NormeTra.UaBase.DeleteNodesRequest)request.Request;

            if (TraceServerModuleInfo.IncludeInterfaceCall)
            {
                TraceServerModuleInfo.InterfaceCall("=> ServerManager.DeleteNodes");
            }

            if (deleteNodesRequest.NodesToDelete == null || deleteNodesRequest.NodesToDelete.Count == 0)
            {
                throw new NormeTra.UaBase.StatusException(NormeTra.UaBase.StatusCodes.BadNothingToDo);
            }

            // The whole request is refused if it is over the session limit; for example, with a
            // limit of 1000, a request of 1001 items returns BadTooManyOperations and no node is
            // deleted.
            if (deleteNodesRequest.NodesToDelete.Count > m_sessionLimits.MaxNodesPerNodeManagement)
            {
                throw new NormeTra.UaBase.StatusException(NormeTra.UaBase.StatusCodes.BadTooManyOperations);
            }

            if (TraceServerModuleInfo.IncludeInterfaceCall)
            {
                TraceServerModuleInfo.InterfaceCall("NodesToDelete.Count={0}", deleteNodesRequest.NodesToDelete.Count);
                // Distinct logs each NodeId once, so a request that names the same node three
                // times lists it once here, while the loop below still processes all three items.
                // The list is built only while interface-call tracing is on.
                TraceServerModuleInfo.InterfaceCall("NodeIds={0}", new NormeTra.UaBase.Variant(new List<NormeTra.UaBase.NodeId>(deleteNodesRequest.NodesToDelete.Select(i => i.NodeId).Distinct())));
            }

            try
            {
                // The capacity is set to the item count so that result i matches item i of
                // NodesToDelete, which is how the client pairs each status with its node.
                NormeTra.UaBase.StatusCodeCollection results = new NormeTra.UaBase.StatusCodeCollection(deleteNodesRequest.NodesToDelete.Count);

                // Items are processed in order, and a failure on one item does not stop the rest.
                foreach (NormeTra.UaBase.DeleteNodesItem nodeToDelete in deleteNodesRequest.NodesToDelete) // serial processing
                {
                    try
                    {
                        {
                            // DeleteTargetReferences is passed through unchanged, so
                            // RootNodeManager decides whether references that point to the deleted
                            // node are removed as well.
                            NormeTra.UaBase.StatusCode statusCode = RootNodeManager.DeleteNode(context, nodeToDelete.NodeId, nodeToDelete.DeleteTargetReferences);
                            results.Add(statusCode);
                        }
                    }
                    catch (Exception e)
                    {
                        // An exception from one deletion becomes that item's StatusCode, so the
                        // results list keeps exactly one entry per item even when a node manager
                        // throws.
                        results.Add(new NormeTra.UaBase.StatusCode(e));
                    }
                }

                // create diagnostics if requested
                diagnosticInfos = UpdateDiagnostics(context, results);

                NormeTra.UaBase.DeleteNodesResponse response = new NormeTra.UaBase.DeleteNodesResponse
                {
                    DiagnosticInfos = diagnosticInfos,
                    Results = results
                };

                // The response must be attached before OnAsyncRequestComplete runs, because that
                // call completes the request that carries it.
                request.Response = response;
                // handle synchronous/asynchronous request
                OnAsyncRequestComplete(context, request, false);
            }
            catch (Exception e)
            {
                // Any failure after validation, including one from UpdateDiagnostics, is reported
                // for the whole request through OnAsyncRequestError, and no partial results are
                // sent.
                OnAsyncRequestError(context, request, false, e);
            }
            finally
            {
                {
                    // The exit trace sits in finally, so it is written on success and on error
                    // alike.
                    if (TraceServerModuleInfo.IncludeInterfaceCall)
                    {
                        TraceServerModuleInfo.InterfaceCall("<= ServerManager.DeleteNodes");
                    }
                }
            }
        }
        #endregion

        #region Method Call

        /// <summary>
        /// Handles an AddReferences request by adding each reference through RootNodeManager, with
        /// one result per item, and sets an AddReferencesResponse. As in DeleteNodes, the empty and
        /// limit checks throw before the try block.
        /// </summary>
        private void AddReferences(RequestContext context)
        {
            if (TraceServerModuleInfo.IncludeInterfaceCall)
            {
                TraceServerModuleInfo.InterfaceCall("=> ServerManager.AddReferences");
            }

            NormeTra.UaBase.IEndpointIncomingRequest request = context.Incoming;
            NormeTra.UaBase.AddReferencesRequest server_request = (NormeTra.UaBase.AddReferencesRequest)request.Request;

            NormeTra.UaBase.DiagnosticInfoCollection diagnosticInfos = null;

            // A null list and an empty list are treated alike and both give BadNothingToDo.
            if (server_request.ReferencesToAdd == null || server_request.ReferencesToAdd.Count == 0)
            {
                throw new NormeTra.UaBase.StatusException(NormeTra.UaBase.StatusCodes.BadNothingToDo);
            }

            if (server_request.ReferencesToAdd.Count > m_sessionLimits.MaxNodesPerNodeManagement)
            {
                throw new NormeTra.UaBase.StatusException(NormeTra.UaBase.StatusCodes.BadTooManyOperations);
            }

            if (TraceServerModuleInfo.IncludeInterfaceCall)
            {
                TraceServerModuleInfo.InterfaceCall("ReferencesToAdd.Count={0}", server_request.ReferencesToAdd.Count);
                // Source ids and target ids are each logged with duplicates removed; targets are
                // ExpandedNodeIds, which is why a separate list type is used.
                TraceServerModuleInfo.InterfaceCall("SourceNodeIds={0}", new NormeTra.UaBase.Variant(new List<NormeTra.UaBase.NodeId>(server_request.ReferencesToAdd.Select(i => i.SourceNodeId).Distinct())));
                TraceServerModuleInfo.InterfaceCall("TargetNodeIds={0}", new NormeTra.UaBase.Variant(new List<NormeTra.UaBase.ExpandedNodeId>(server_request.ReferencesToAdd.Select(i => i.TargetNodeId).Distinct())));
            }

            try
            {
                // One result slot is kept per requested reference, in request order.
                NormeTra.UaBase.StatusCodeCollection results = new NormeTra.UaBase.StatusCodeCollection(server_request.ReferencesToAdd.Count);

                foreach (NormeTra.UaBase.AddReferencesItem referenceToAdd in server_request.ReferencesToAdd) // serial processing
                {
                    try
                    {
                        // A null source, reference type or target id ends that item at once with a
                        // bad status, and RootNodeManager is not called for it; the loop moves on
                        // to the next item.
                        if (NormeTra.UaBase.NodeId.IsNull(referenceToAdd.SourceNodeId))
                        {
                            results.Add(NormeTra.UaBase.StatusCodes.BadSourceNodeIdInvalid);
                            continue;
                        }

                        if (NormeTra.UaBase.NodeId.IsNull(referenceToAdd.ReferenceTypeId))
                        {
                            results.Add(NormeTra.UaBase.StatusCodes.BadTargetNodeIdInvalid);
                            continue;
                        }

                        if (NormeTra.UaBase.NodeId.IsNull(referenceToAdd.TargetNodeId))
                        {
                            results.Add(NormeTra.UaBase.StatusCodes.BadTargetNodeIdInvalid);
                            continue;
                        }

                        // IsForward is negated because RootNodeManager takes an inverse flag: a
                        // forward reference is added with inverse false and a backward one with
                        // inverse true. The last argument is always false for additions.
                        NormeTra.UaBase.StatusCode statusCode = RootNodeManager.AddReference(context, referenceToAdd.SourceNodeId, referenceToAdd.ReferenceTypeId, !referenceToAdd.IsForward, referenceToAdd.TargetNodeId, false);
                        results.Add(statusCode);
                    }
                    catch (Exception e)
                    {
                        // A throwing item records its own status and does not abort the other
                        // items in the request.
                        results.Add(new NormeTra.UaBase.StatusCode(e));
                    }
                }

                // create diagnostics if requested
                diagnosticInfos = UpdateDiagnostics(context, results);

                NormeTra.UaBase.AddReferencesResponse response = new NormeTra.UaBase.AddReferencesResponse
                {
                    Results = results,
                    DiagnosticInfos = diagnosticInfos
                };

                // The response is attached before completion, in the same order as in DeleteNodes.
                request.Response = response;
                // handle synchronous/asynchronous request
                OnAsyncRequestComplete(context, request, false);
            }
            catch (Exception e)
            {
                // A failure while building diagnostics or the response is reported for the whole
                // request instead of per item.
                OnAsyncRequestError(context, request, false, e);
            }
            finally
            {
                if (TraceServerModuleInfo.IncludeInterfaceCall)
                {
                    TraceServerModuleInfo.InterfaceCall("<= ServerManager.AddReferences");
                }
            }
        }
        #endregion

        #region Method Call

        /// <summary>
        /// Handles a DeleteReferences request by removing each reference through RootNodeManager
        /// and sets a DeleteReferencesResponse. Its checks, result order and error paths are the
        /// same as in AddReferences.
        /// </summary>
        private void DeleteReferences(RequestContext context)
        {
            if (TraceServerModuleInfo.IncludeInterfaceCall)
            {
                TraceServerModuleInfo.InterfaceCall("=> ServerManager.DeleteReferences");
            }

            NormeTra.UaBase.IEndpointIncomingRequest request = context.Incoming;
            NormeTra.UaBase.DeleteReferencesRequest server_request = (NormeTra.UaBase.DeleteReferencesRequest)request.Request;

            NormeTra.UaBase.DiagnosticInfoCollection diagnosticInfos = null;

            if (server_request.ReferencesToDelete == null || server_request.ReferencesToDelete.Count == 0)
            {
                throw new NormeTra.UaBase.StatusException(NormeTra.UaBase.StatusCodes.BadNothingToDo);
            }

            // References to delete are counted against the same MaxNodesPerNodeManagement limit
            // that applies to node deletions and reference additions.
            if (server_request.ReferencesToDelete.Count > m_sessionLimits.MaxNodesPerNodeManagement)
            {
                throw new NormeTra.UaBase.StatusException(NormeTra.UaBase.StatusCodes.BadTooManyOperations);
            }

            if (TraceServerModuleInfo.IncludeInterfaceCall)
            {
                TraceServerModuleInfo.InterfaceCall("NodesToDelete.Count={0}", server_request.ReferencesToDelete.Count);
                // Each listed id appears once in the trace even when several references share a
                // source or a target.
                TraceServerModuleInfo.InterfaceCall("SourceNodeIds={0}", new NormeTra.UaBase.Variant(new List<NormeTra.UaBase.NodeId>(server_request.ReferencesToDelete.Select(i => i.SourceNodeId).Distinct())));
                TraceServerModuleInfo.InterfaceCall("TargetNodeIds={0}", new NormeTra.UaBase.Variant(new List<NormeTra.UaBase.ExpandedNodeId>(server_request.ReferencesToDelete.Select(i => i.TargetNodeId).Distinct())));
            }

            try
            {
                // Results line up with ReferencesToDelete by index.
                NormeTra.UaBase.StatusCodeCollection results = new NormeTra.UaBase.StatusCodeCollection(server_request.ReferencesToDelete.Count);

                foreach (NormeTra.UaBase.DeleteReferencesItem referenceToAdd in server_request.ReferencesToDelete) // serial processing
                {
                    try
                    {
                        // Null ids are rejected per item with a bad status and never reach
                        // RootNodeManager, and the loop continues with the next item.
                        if (NormeTra.UaBase.NodeId.IsNull(referenceToAdd.SourceNodeId))
                        {
                            results.Add(NormeTra.UaBase.StatusCodes.BadSourceNodeIdInvalid);
                            continue;
                        }

                        if (NormeTra.UaBase.NodeId.IsNull(referenceToAdd.ReferenceTypeId))
                        {
                            results.Add(NormeTra.UaBase.StatusCodes.BadTargetNodeIdInvalid);
                            continue;
                        }

                        if (NormeTra.UaBase.NodeId.IsNull(referenceToAdd.TargetNodeId))
                        {
                            results.Add(NormeTra.UaBase.StatusCodes.BadTargetNodeIdInvalid);
                            continue;
                        }

                        // As in AddReferences, the inverse flag is the negation of IsForward;
                        // DeleteBidirectional is passed through so that RootNodeManager can also
                        // remove the matching reference in the opposite direction.
                        NormeTra.UaBase.StatusCode statusCode = RootNodeManager.DeleteReference(context, referenceToAdd.SourceNodeId, referenceToAdd.ReferenceTypeId, !referenceToAdd.IsForward, referenceToAdd.TargetNodeId, referenceToAdd.DeleteBidirectional);
                        results.Add(statusCode);
                    }
                    catch (Exception e)
                    {
                        // An exception from one deletion becomes that item's status, so the count
                        // of results still equals the count of items.
                        results.Add(new NormeTra.UaBase.StatusCode(e));
                    }
                }

                // create diagnostics if requested
                diagnosticInfos = UpdateDiagnostics(context, results);

                NormeTra.UaBase.DeleteReferencesResponse response = new NormeTra.UaBase.DeleteReferencesResponse
                {
                    Results = results,
                    DiagnosticInfos = diagnosticInfos
                };

                // The response is assigned first, so that OnAsyncRequestComplete can send it.
                request.Response = response;
                // handle synchronous/asynchronous request
                OnAsyncRequestComplete(context, request, false);
            }
            catch (Exception e)
            {
                // Request-wide failures are routed to OnAsyncRequestError with the same arguments
                // that the other handlers use.
                OnAsyncRequestError(context, request, false, e);
            }
            finally
            {
                if (TraceServerModuleInfo.IncludeInterfaceCall)
                {
                    TraceServerModuleInfo.InterfaceCall("<= ServerManager.DeleteReferences");
                }
            }
        }
        #endregion

        #region Method Call

        /// <summary>
        /// Gets a query handle for the view to query.
        /// </summary>
        protected virtual NormeTra.UaBase.StatusCode GetQueryHandle(
            RequestContext             context,
            ViewHandle                 viewHandle,
            out QueryHandle            handle)
        {
            // The out parameter is cleared before returning so that callers see no stale handle.
            // With this default, BeginQueryFirst stops with BadNotImplemented at its query-handle
            // step unless a subclass overrides this method.
            handle = null;
            return NormeTra.UaBase.StatusCodes.BadNotImplemented;
        }

        /// <summary>
        /// Called when a QueryFirst service request arrives.
        /// </summary>
        public virtual void BeginQueryFirst(
            RequestContext             context,
            NormeTra.UaBase.IEndpointIncomingRequest incoming)
        {
            // The entry and exit traces here are written without checking IncludeInterfaceCall.
            TraceServerModuleInfo.InterfaceCall("=> ServerManager.BeginQueryFirst");

            try
            {
                // There is no catch block in this method, so a failed cast or any StatusException
                // thrown below goes straight to the caller; the finally block only writes the exit
                // trace.
                NormeTra.UaBase.QueryFirstRequest request = (NormeTra.UaBase.QueryFirstRequest)incoming.Request;

                // check counts.
                if (request.NodeTypes == null || request.NodeTypes.Count == 0)
                {
                    throw new NormeTra.UaBase.StatusException(NormeTra.UaBase.StatusCodes.BadNothingToDo);
                }

                if (TraceServerModuleInfo.IncludeInterfaceCall)
                {
                    TraceServerModuleInfo.InterfaceCall("NodeTypes.Count={0}", request.NodeTypes.Count);
                    TraceServerModuleInfo.InterfaceCall("NodeIds={0}", new NormeTra.UaBase.Variant(new List<NormeTra.UaBase.ExpandedNodeId>(request.NodeTypes.Select(i => i.TypeDefinitionNode).Distinct())));
                }

                ViewHandle viewToQuery = null;
                // The requested view is resolved into a handle first, because the query handle and
                // the continuation point both depend on it. A bad status ends the request before
                // any query state is created.
                NormeTra.UaBase.StatusCode result = RootNodeManager.GetViewHandle(
                    context,
                    request.View,
                    out viewToQuery);

                if (NormeTra.UaBase.StatusCode.IsBad(result))
                {
                    throw new NormeTra.UaBase.StatusException(result);
                }

                // get a query handle for the server.
                QueryHandle queryHandle = null;
                // A bad result here, including the default BadNotImplemented, is thrown as a
                // StatusException.
                result = GetQueryHandle(context, viewToQuery, out queryHandle);

                if (NormeTra.UaBase.StatusCode.IsBad(result))
                {
                    throw new NormeTra.UaBase.StatusException(result);
                }

                // construct the continuation point object that stores state associated with the request.
                QueryContinuationPoint continuationPoint = new QueryContinuationPoint
                {
                    ViewToQuery = viewToQuery,
                    QueryHandle = queryHandle,
                    NodeTypes = request.NodeTypes,
                    Filter = request.Filter,
                    MaxDataSetsToReturn = request.MaxDataSetsToReturn,
                    MaxReferencesToReturn = request.MaxReferencesToReturn
                };

                // The context and the incoming request are packed into the callback state, so that
                // OnQueryFirstComplete can find the request it has to answer once the asynchronous
                // query finishes.
                QueryAsyncRequestData data = new QueryAsyncRequestData
                {
                    Context = context,
                    Incoming = incoming
                };

                // start the async query operation.
                result = continuationPoint.QueryManager.BeginQuery(
                    context,
                    continuationPoint,
                    false,
                    OnQueryFirstComplete,
                    data);

                // check for error.
                if (NormeTra.UaBase.StatusCode.IsBad(result))
                {
                    // Only a bad status from starting the query is raised here; results and later
                    // errors arrive through the callback.
                    throw new NormeTra.UaBase.StatusException(result);
                }
            }
            finally
            {
                // Traced in finally so that every exit, including a thrown StatusException, is
                // logged.
                TraceServerModuleInfo.InterfaceCall("<= ServerManager.BeginQueryFirst");
            }
        }

        #endregion

        #region Initialize

        /// <summary>
        /// Creates the scope mapper.
        /// </summary>
        protected NormeTra.UaBase.IScopeMapper CreateScopeMapper()
        {
            // Not virtual, so subclasses cannot replace the DefaultScopeMapper through this
            // method.
            return new NormeTra.UaBase.DefaultScopeMapper();
        }

        /// <summary>
        /// Create an instance of the translation manager. This function can be overridden by subclasses to hook in custom path resolvers.
        /// </summary>
        protected virtual NormeTra.UaBase.ITranslationManager CreateTranslationManager(NormeTra.UaBase.ApplicationInstanceBase application)
        {
            if (TraceServerModuleInfo.IncludeProgramFlow)
            {
                TraceServerModuleInfo.ProgramFlow("=> ServerManager.CreateTranslationManager");
            }

            try
            {
                // The return inside try still lets the finally block write the exit trace after
                // the manager is created.
                return new ResourceManager(application);
            }
            finally
            {
                if (TraceServerModuleInfo.IncludeProgramFlow)
                {
                    TraceServerModuleInfo.ProgramFlow("<= ServerManager.CreateTranslationManager");
                }
            }
        }
        /// <summary>
        /// Initializes the user certificate validator.
        /// </summary>
        protected virtual NormeTra.UaBase.ICertificateValidator InitializeUserCertificateValidator()
        {
            // Returns a certificate validator for user identity certificates, or null when
            // certificate user identities are disabled or the stores are not configured as a pair.
            // A null result comes from three cases: the feature is off, neither store is set, or
            // only one of them is set.
            if (TraceServerModuleInfo.IncludeProgramFlow)
            {
                TraceServerModuleInfo.ProgramFlow("=> ServerManager.InitializeUserCertificateValidator");
            }

            try
            {
                // Each level of the settings is checked for null, so a missing ServerSettings or
                // UserIdentity section means no validator is created, with no exception.
                if (this.Application.ApplicationSettings.ServerSettings != null && this.Application.ApplicationSettings.ServerSettings.UserIdentity != null && this.Application.ApplicationSettings.ServerSettings.UserIdentity.EnableCertificate)
                {
                    NormeTra.UaSchema.UserIdentitySettings settings = this.Application.ApplicationSettings.ServerSettings.UserIdentity;

                    // An empty string counts the same as a missing store path.
                    bool trustedStoreConfigured = !string.IsNullOrEmpty(settings.UserTrustedCertificateStore);
                    bool issuerStoreConfigured = !string.IsNullOrEmpty(settings.UserIssuerCertificateStore);

                    // With neither path set, creating no validator is reported only at Info level
                    // and is not treated as an error.
                    if (!trustedStoreConfigured && !issuerStoreConfigured)
                    {
                        if (TraceServerModuleInfo.IncludeInfo)
                        {
                            TraceServerModuleInfo.Info("UserCertificateValidator not created");
                        }

                        return null;
                    }

                    // The XOR is true when exactly one path is set; for example, a trusted path
                    // "A" with an empty issuer path gives true ^ false = true, so a warning is
                    // logged and null is returned. Both stores must be given together.
                    if (trustedStoreConfigured ^ issuerStoreConfigured)
                    {
                        if (TraceServerModuleInfo.IncludeWarning)
                        {
                            TraceServerModuleInfo.Warning("UserCertificateValidator is not created because of a configuration error");
                        }

                        if (TraceServerModuleInfo.IncludeData)
                        {
                            // Both paths are logged so that the missing one can be seen in the
                            // trace.
                            NormeTra.UaBase.TraceBlock block = TraceServerModuleInfo.StartDataBlock();
                            TraceServerModuleInfo.Data(block, "UserCertificateTrustedStore = {0}", settings.UserTrustedCertificateStore);
                            TraceServerModuleInfo.Data(block, "UserCertificateIssuerStore = {0}", settings.UserIssuerCertificateStore);
                            TraceServerModuleInfo.EndDataBlock(block);
                        }

                        return null;
                    }

                    if (TraceServerModuleInfo.IncludeInfo)
                    {
                        TraceServerModuleInfo.Info("Creating UserCertificateStore");
                    }

                    if (TraceServerModuleInfo.IncludeData)
                    {
                        NormeTra.UaBase.TraceBlock block = TraceServerModuleInfo.StartDataBlock();
                        TraceServerModuleInfo.Data(block, "{");
                        TraceServerModuleInfo.Data(block, "   UserCertificateTrustedStore = {0}", settings.UserTrustedCertificateStore);
                        TraceServerModuleInfo.Data(block, "   UserCertificateIssuerStore = {0}", settings.UserIssuerCertificateStore);
                        TraceServerModuleInfo.Data(block, "   UserTrustedCertificateStore = {0}", settings.UserTrustedCertificateStore);
                        TraceServerModuleInfo.Data(block, "   UserCertificateCheckSettings = {0}", settings.UserCertificateCheckSettings);
                        TraceServerModuleInfo.Data(block, "}");
                        TraceServerModuleInfo.EndDataBlock(block);
                    }

                    // A null CheckSettings is allowed, and the null-conditional reads below then
                    // give null default and per-certificate settings.
                    NormeTra.UaSchema.CertificateCheckSettings checkSettings = settings.UserCertificateCheckSettings;

                    // BuildIndex runs before Default and PerCertificateSettings are read into the
                    // validator settings.
                    if (checkSettings != null)
                    {
                        checkSettings.BuildIndex();
                    }

                    // create the validator.
                    NormeTra.UaBase.DefaultCertificateValidator validator = new NormeTra.UaBase.DefaultCertificateValidator(
                        this.Application.SecurityProvider,
                        new NormeTra.UaBase.CertificateValidatorSettings
                        {
                            TrustedStore = this.Application.SecurityProvider.CreateCertificateStore(settings.UserTrustedCertificateStore, true, false),
                            IssuersStore = this.Application.SecurityProvider.CreateCertificateStore(settings.UserIssuerCertificateStore, true, false),
                            RejectedStore = this.Application.SecurityProvider.CreateCertificateStore(settings.UserRejectedCertificateStore, true, false),
                            CacheAfterValidation = true,
                            DefaultCheckSettings = checkSettings?.Default,
                            PerCertificateCheckSettings = checkSettings?.PerCertificateSettings,
                        }
                        , true
                    );

                    // listen for validation errors.
                    validator.ValidationError += new EventHandler<NormeTra.UaBase.CertificateValidationEventArgs>(UserCertificateValidator_ValidationError);
                    // The validator is returned with its ValidationError handler already attached,
                    // so no validation can run before the handler exists.
                    return validator;
                }

                // Reached when certificate user identities are disabled or the settings section is
                // missing.
                return null;
            }
            finally
            {
                // Logged in finally so that every early return also writes the exit trace.
                if (TraceServerModuleInfo.IncludeProgramFlow)
                {
                    TraceServerModuleInfo.ProgramFlow("<= ServerManager.InitializeUserCertificateValidator");
                }
            }
        }

        /// <summary>
        /// Handles the ValidationError event of the UserCertificateValidator control.
        /// </summary>
        private void UserCertificateValidator_ValidationError(object sender, NormeTra.UaBase.CertificateValidationEventArgs e)
        {
            // send the event.
            var untrustedUserCertificate = UntrustedUserCertificate;

            // The delegate is copied to a local first, so a handler removed between the null check
            // and the call cannot cause a NullReferenceException. With no subscriber, e.Accept is
            // left untouched.
            if (untrustedUserCertificate != null)
            {
                // The handler's answer is read back from eventArgs after the call, which is how
                // its decision reaches the validator.
                UntrustedUserCertificateEventArgs eventArgs = new UntrustedUserCertificateEventArgs(this, e);
                if (TraceStackModuleInfo.IncludeProgramFlow)
                {
                    TraceStackModuleInfo.ProgramFlow("CALL UntrustedUserCertificate");
                }

                try
                {
                    // An exception from a subscriber is logged and then rethrown unchanged, so it
                    // reaches the validator that raised the event.
                    untrustedUserCertificate(this, eventArgs);
                }
                catch (Exception exception)
                {
                    if (TraceStackModuleInfo.IncludeError)
                    {
                        TraceStackModuleInfo.Error(exception, "Unexpected error raising UntrustedUserCertificate event");
                    }

                    throw;
                }

                if (TraceStackModuleInfo.IncludeProgramFlow)
                {
                    TraceStackModuleInfo.ProgramFlow("DONE UntrustedUserCertificate");
                }

                // The handler's decision is copied back into the validator's event arguments
                // whether it accepts or rejects.
                e.Accept = eventArgs.Accept;

                // check if event handler accepted the certificate.
                if (eventArgs.Accept)
                {
                    // accept the certificate.
                    if (eventArgs.ValidationError == NormeTra.UaBase.StatusCodes.BadSecurityChecksFailed || eventArgs.ValidationError == NormeTra.UaBase.StatusCodes.BadCertificateUntrusted)
                    {
                        // The certificate is accepted on the validator only for
                        // BadSecurityChecksFailed or BadCertificateUntrusted; for any other
                        // validation error the certificate is not accepted here and is not stored,
                        // even when the handler set Accept.
                        eventArgs.CertificateValidator.Accept(e.Certificate, e.Error);

                        // save the certificate for future use.
                        if (eventArgs.Persist)
                        {
                            // Persisting needs a trusted store on the event; without one, nothing
                            // is written, even when Persist is set.
                            if (e.TrustedStore != null)
                            {
                                // The accepted certificate is added to the trusted store, so later
                                // validations can find it there.
                                e.TrustedStore.Add(eventArgs.Certificate, true, false, null);

                                // Issuer certificates are stored only when an issuer store exists
                                // and the handler supplied issuers; otherwise only the certificate
                                // itself is kept.
                                if (e.IssuerStore != null && eventArgs.Issuers != null)
                                {
                                    foreach (NormeTra.UaBase.ICertificate issuer in eventArgs.Issuers)
                                    {
                                        e.IssuerStore.Add(issuer, true, false, null);
                                    }
                                }
                            }
                        }
                    }
                }
            }
        }

        #endregion
    }
}
