/*
 * Handles event history updates and deletes, and the subscription service requests of the server
 * manager. BeginHistoryUpdateEvent resolves each requested node to a handle and opens one
 * transaction per update manager. It hands each operation to its manager and then finishes every
 * transaction. Results arrive either straight away or later through OnHistoryUpdateEventComplete,
 * and whichever path gets true from OperationComplete calls EndHistoryUpdate, which fills gaps,
 * builds diagnostics and sends the response. All of these share one HistoryUpdateAsyncRequestData
 * per request, whose Results list is indexed by each operation's position in the request and is
 * guarded by locking that object. The subscription handlers cast the incoming request, delegate to
 * SubscriptionManager, copy its out values into a response and call OnAsyncRequestComplete, while
 * UpdateSubscriptionDiagnostics keeps the server and session subscription counters.
 */
#region Using Directives

using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.CompilerServices;

using NormeTra.UaBase;
using NormeTra.UaServer;
#endregion

namespace NormeTra.UaServer
{
    /// <summary>
    /// A top-level class which manages all global server objects.
    /// </summary>
    public partial class ServerManager :
        SessionServerBase,
        IServerMethods,
        IServerConfigurationMethods,
        Model.ITraceObjectMethods
    {
        #region HistoryUpdate Methods
        /// <summary>
        /// Starts a HistoryUpdate request whose details are event updates or event deletes, as
        /// chosen by transactionType; with any other type every operation gets BadNotSupported. It
        /// may return before all results are known: the response is sent by EndHistoryUpdate,
        /// called either at the end of this method or from OnHistoryUpdateEventComplete.
        /// </summary>
        private void BeginHistoryUpdateEvent(RequestContext context, IEndpointIncomingRequest incoming,
            HistoryUpdateRequest request, TransactionType transactionType)
        {
            // validate the number of operations.
            if (request.HistoryUpdateDetails.Count > m_sessionLimits.MaxNodesPerHistoryEventUpdate)
            {
                // Checked before anything is allocated, so an oversized request fails as a whole
                // with a service-level error instead of per-operation results; with a limit of
                // 100, a request of 101 details is rejected and one of 100 goes on.
                throw new StatusException(StatusCodes.BadTooManyOperations);
            }

            // Each pass of the loop below adds exactly one entry, either a final error result or a
            // null placeholder, so results[ii] lines up with HistoryUpdateDetails[ii] and later
            // code can assign by operation.Index.
            HistoryUpdateResultCollection results = new HistoryUpdateResultCollection(request.HistoryUpdateDetails.Count);

            // this handle is used to cache the node manager used to host the node and the actual node handle.
            List<HistoryEventOperationHandle> operations = new List<HistoryEventOperationHandle>(request.HistoryUpdateDetails.Count);

            // all operations in a view are commited at the same time so so it is necessary to create
            // transactions for each node manager involved.
            Dictionary<IHistoryUpdateEventManager, HistoryEventTransactionHandle> nodeManagerTransactions = new Dictionary<IHistoryUpdateEventManager, HistoryEventTransactionHandle>();
            // keep track of the number of pending operations.
            HistoryUpdateAsyncRequestData callbackData = new HistoryUpdateAsyncRequestData()
            {
                Context = context,
                Incoming = incoming,
                Request = request,
                Results = results,
                OperationCount = request.HistoryUpdateDetails.Count
            };

            // Set when an OperationComplete call made on this thread returns true, meaning this
            // method rather than a callback must call EndHistoryUpdate. The "||
            // operationsComplete" form keeps a true value from being overwritten by later calls
            // that return false.
            bool operationsComplete = false;

            // find all of the nodes involved.
            for (int ii = 0; ii < request.HistoryUpdateDetails.Count; ii++)
            {
                // Each detail is unwrapped from its ExtensionObject here and again in the second
                // loop, because an operation handle keeps only the index, not the details.
                HistoryUpdateDetails details = ExtensionObject.GetObject<HistoryUpdateDetails>(request.HistoryUpdateDetails[ii]);
                HistoryEventHandle nodeHandle = null;

                NodeId nodeId = null;
                StatusCode error = StatusCodes.Good;
                // Only the two event transaction types yield a NodeId; for any other type error
                // stays bad, so the lookup below is skipped and the operation ends with
                // BadNotSupported.
                switch (transactionType)
                {
                    case TransactionType.HistoryUpdateEvents:
                        nodeId = (details as UpdateEventDetails).NodeId;  // get NodeId from HistoryUpdate details
                        break;
                    case TransactionType.HistoryDeleteEvents:
                        nodeId = (details as DeleteEventDetails).NodeId;  // get NodeId from HistoryDelete details
                        break;
                    default:
                        error = StatusCodes.BadNotSupported;
                        break;
                }

                // get the node manager for the node.
                if (error.IsGood())
                {
                    // RootNodeManager resolves the node to a handle carrying the UpdateManager
                    // that owns it; a bad status here ends this operation with that same status.
                    error = RootNodeManager.GetHistoryEventHandle(context, nodeId, out nodeHandle);
                }

                // return error for null Handle
                if (StatusCode.IsBad(error))
                {
                    // A failed lookup is a finished operation at once, so OperationComplete is
                    // called for it as well; every one of the OperationCount operations must
                    // report completion exactly once on one path or another.
                    results.Add(new HistoryUpdateResult()
                    {
                        StatusCode = error
                    });

                    operationsComplete = callbackData.OperationComplete() || operationsComplete;
                    continue;
                }

                // return error for unknown NodeManager
                if (nodeHandle.UpdateManager == null)
                {
                    // A node that resolves but has no update manager cannot be changed through
                    // event history, so it is reported as BadNotSupported.
                    results.Add(new HistoryUpdateResult()
                    {
                        StatusCode = StatusCodes.BadNotSupported
                    });

                    operationsComplete = callbackData.OperationComplete() || operationsComplete;
                    continue;
                }

                // check if a transaction has already been started for this node manager.
                HistoryEventTransactionHandle nodeManagerTransaction = null;

                // Transactions are keyed by manager, so nodes of the same manager share one
                // transaction: nodes A and B in manager M1 and node C in M2 give two transactions,
                // with A and B both referring to M1's. Opening one passes
                // OnHistoryUpdateEventComplete and callbackData, which is how the manager reports
                // each result later.
                if (!nodeManagerTransactions.TryGetValue(nodeHandle.UpdateManager, out nodeManagerTransaction))
                {
                    // begin the transaction.
                    error = nodeHandle.UpdateManager.BeginHistoryUpdateEventTransaction(
                        context,
                        (uint)request.HistoryUpdateDetails.Count,
                        transactionType,
                        OnHistoryUpdateEventComplete,
                        callbackData,
                        out nodeManagerTransaction);

                    // return error for BeginTransaction error
                    if (StatusCode.IsBad(error))
                    {
                        // If a manager refuses to open a transaction, only this operation fails;
                        // nothing is stored in the dictionary, so the next node of the same
                        // manager tries to open one again.
                        results.Add(new HistoryUpdateResult()
                        {
                            StatusCode = error
                        });

                        operationsComplete = callbackData.OperationComplete() || operationsComplete;
                        continue;
                    }

                    // save the transaction.
                    nodeManagerTransactions.Add(nodeHandle.UpdateManager, nodeManagerTransaction);
                }

                // save the operation context for later.
                operations.Add(new HistoryEventOperationHandle(nodeHandle)
                {
                    Index = ii,
                    Transaction = nodeManagerTransaction
                });

                // leave a placeholder for the result.
                results.Add(null);
            }

            // apply the operations in each node manager.
            if (operations.Count > 0)
            {
                // Second pass: only operations that found both a handle and a transaction reach
                // this loop. Each is handed to its manager, which may report the result later
                // through the callback instead of in the returned status.
                for (int ii = 0; ii < operations.Count; ii++)
                {
                    HistoryEventOperationHandle operation = operations[ii];
                    HistoryUpdateDetails updateDetails = ExtensionObject.GetObject<HistoryUpdateDetails>(request.HistoryUpdateDetails[operation.Index]);

                    // Starts as BadNotSupported for a type outside the two cases below, although
                    // the first pass already keeps such operations out of this list.
                    StatusCode error = StatusCodes.BadNotSupported;

                    switch (transactionType)
                    {
                        case TransactionType.HistoryUpdateEvents:
                            error = operation.UpdateManager.BeginHistoryUpdateEvent(operations[ii], updateDetails as UpdateEventDetails);
                            break;

                        case TransactionType.HistoryDeleteEvents:
                            error = operation.UpdateManager.BeginHistoryDeleteEvent(operations[ii], updateDetails as DeleteEventDetails);
                            break;
                    }

                    // check for unexpected error.
                    if (StatusCode.IsBad(error))
                    {
                        // Takes the same lock as the completion callbacks on the same object,
                        // because once operations are handed to managers, results and
                        // OperationComplete calls may come from other threads.
                        lock (callbackData)
                        {
                            // A bad status returned here is taken as the operation's final result:
                            // its null placeholder is replaced and the operation is counted as
                            // done on this thread.
                            results[operation.Index] = new HistoryUpdateResult()
                            {
                                StatusCode = error
                            };

                            operationsComplete = callbackData.OperationComplete() || operationsComplete;
                        }
                    }
                }
            }

            // complete all transactions.
            foreach (KeyValuePair<IHistoryUpdateEventManager, HistoryEventTransactionHandle> entry in nodeManagerTransactions)
            {
                // Every transaction opened in the first pass is finished, including those whose
                // operations all failed in the second pass; this happens before the completion
                // check below.
                entry.Key.FinishHistoryUpdateEventTransaction(entry.Value);
            }

            // check for completion.
            if (operationsComplete)
            {
                // Reached only when OperationComplete signalled completion on this thread, for
                // example when every operation failed before being handed on; otherwise a callback
                // calls EndHistoryUpdate.
                EndHistoryUpdate(callbackData, false);
            }
        }

        /// <summary>
        /// Called when an history update operation completes asynchronously.
        /// </summary>
        /// <param name="operationHandle">Operation Handle.</param>
        /// <param name="callbackData">Callback Data.</param>
        /// <param name="result">Result.</param>
        /// <param name="doNotBlockThread">If set to <c>true</c> do not block thread otherwise wait for runtime to be initialized (fires exception).</param>
        private void OnHistoryUpdateDataComplete(HistoryDataOperationHandle operationHandle, object callbackData, HistoryUpdateResult result, bool doNotBlockThread)
        {
            // Same completion steps as OnHistoryUpdateEventComplete, but for data operations: the
            // result is stored at the operation's index under the lock, and EndHistoryUpdate runs
            // outside the lock if this call completed the request.
            if (TraceBase<TraceServerModuleInfo>.IncludeProgramFlow) TraceBase<TraceServerModuleInfo>.ProgramFlow("=> ServerManager.OnHistoryUpdateComplete");

            try
            {
                HistoryUpdateAsyncRequestData data = callbackData as HistoryUpdateAsyncRequestData;

                // sync operation with synchronous completion ?
                bool complete = false;

                // Storing the result and counting it happen together under the lock shared with
                // BeginHistoryUpdateEvent and the other callbacks, so concurrent reports cannot
                // interleave between the two steps.
                lock (data)
                {
                    data.Results[operationHandle.Index] = result;
                    complete = data.OperationComplete() || complete;
                }

                if (complete)
                {
                    // Called after the lock is released; doNotBlockThread is passed through
                    // unchanged to the response path.
                    EndHistoryUpdate(data, doNotBlockThread);
                }
            }
            catch (Exception e)
            {
                // The exception is logged and not rethrown, so a failure here never propagates
                // back into the node manager that made the callback.
                TraceBase<TraceServerModuleInfo>.Error(e, "Unexpected error processing OnHistoryUpdateComplete.");
            }
            finally
            {
                if (TraceBase<TraceServerModuleInfo>.IncludeProgramFlow) TraceBase<TraceServerModuleInfo>.ProgramFlow("<= ServerManager.OnHistoryUpdateComplete");
            }
        }

        /// <summary>
        /// Called when an history update event operation completes asynchronously.
        /// </summary>
        /// <param name="operationHandle">Operation Handle.</param>
        /// <param name="callbackData">Callback Data.</param>
        /// <param name="result">Result.</param>
        /// <param name="doNotBlockThread">If set to <c>true</c> do not block thread otherwise wait for runtime to be initialized (fires exception).</param>
        private void OnHistoryUpdateEventComplete(HistoryEventOperationHandle operationHandle, object callbackData, HistoryUpdateResult result, bool doNotBlockThread)
        {
            // Event counterpart of OnHistoryUpdateDataComplete, registered by
            // BeginHistoryUpdateEvent as the transaction callback, with the request's
            // HistoryUpdateAsyncRequestData as callbackData.
            if (TraceBase<TraceServerModuleInfo>.IncludeProgramFlow) TraceBase<TraceServerModuleInfo>.ProgramFlow("=> ServerManager.OnHistoryUpdateEventComplete");

            try
            {
                HistoryUpdateAsyncRequestData data = callbackData as HistoryUpdateAsyncRequestData;

                // sync operation with synchronous completion ?
                bool complete = false;

                lock (data)
                {
                    // operationHandle.Index is the request position saved in the first pass of
                    // BeginHistoryUpdateEvent, so the result lands in the slot reserved by its
                    // null placeholder.
                    data.Results[operationHandle.Index] = result;
                    complete = data.OperationComplete() || complete;
                }

                if (complete)
                {
                    EndHistoryUpdate(data, doNotBlockThread);
                }
            }
            catch (Exception e)
            {
                // Logged only, so the calling node manager is not disturbed by an error in the
                // response path.
                TraceBase<TraceServerModuleInfo>.Error(e, "Unexpected error processing OnHistoryUpdateEventComplete.");
            }
            finally
            {
                if (TraceBase<TraceServerModuleInfo>.IncludeProgramFlow) TraceBase<TraceServerModuleInfo>.ProgramFlow("<= ServerManager.OnHistoryUpdateEventComplete");
            }
        }

        /// <summary>
        /// Ends the history update.
        /// </summary>
        /// <param name="data">The data.</param>
        /// <param name="doNotBlockThread">If set to <c>true</c> do not block thread otherwise wait for runtime to be initialized (fires exception).</param>
        private void EndHistoryUpdate(HistoryUpdateAsyncRequestData data, bool doNotBlockThread)
        {
            // Builds and sends the HistoryUpdate response once completion is signalled; both the
            // data and the event completion paths end here.
            if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall) TraceBase<TraceServerModuleInfo>.InterfaceCall("=> ServerManager.EndHistoryUpdate");

            try
            {

                if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall) TraceBase<TraceServerModuleInfo>.InterfaceCall("HistoryUpdateResults={0}", new Variant(new List<StatusCode>(from i in data.Results select i.StatusCode)));

                // check if the request was cancelled.
                if (data.Context.OperationStatus == StatusCodes.BadRequestCancelledByClient)
                {
                    // A request cancelled by the client gets no response from here, and the
                    // collected results are dropped.
                    return;
                }

                // fill in any null results.
                bool diagnosticsExist = false;

                // Visits every slot. A result that never arrived still holds null and becomes
                // BadTimeout, so the response has one result per requested detail: [Good, null,
                // Bad] becomes [Good, BadTimeout, Bad]. There is no early break because each null
                // must be filled.
                for (int ii = 0; ii < data.Results.Count; ii++)
                {
                    if (data.Results[ii] == null)
                    {
                        data.Results[ii] = new HistoryUpdateResult()
                        {
                            StatusCode = StatusCodes.BadTimeout
                        };
                    }

                    if (data.Results[ii].StatusCode.Diagnostics != null)
                    {
                        diagnosticsExist = true;
                    }
                }

                // create diagnostic info.
                if (diagnosticsExist)
                {
                    // Diagnostic infos are built for all results only when at least one status
                    // carries diagnostics; otherwise data.DiagnosticInfos is left as it was.
                    data.DiagnosticInfos = CreateDiagnostics(data.Context, from c in data.Results select c.StatusCode);
                }

                // write the response.
                HistoryUpdateResponse response = new HistoryUpdateResponse()
                {
                    Results = data.Results,
                    DiagnosticInfos = data.DiagnosticInfos
                };

                // The response is attached to the incoming request before OnAsyncRequestComplete
                // sends it.
                data.Incoming.Response = response;

                // send the response.
                OnAsyncRequestComplete(data.Context, data.Incoming, doNotBlockThread);
            }
            catch (Exception e)
            {
                // Any failure while building or sending becomes an error response through
                // OnAsyncRequestError instead of an exception thrown to the callback's caller.
                OnAsyncRequestError(data.Context, data.Incoming, doNotBlockThread, e);
            }
            finally
            {
                if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall) TraceBase<TraceServerModuleInfo>.InterfaceCall("<= ServerManager.EndHistoryUpdate");
            }
        }
        #endregion


        #region Subscription Methods

        /// <summary>
        /// Creates a new subscription.
        /// </summary>
        /// <param name="context">The context.</param>
        private void CreateSubscription(RequestContext context)
        {
            // SubscriptionManager creates the subscription and returns its id and the revised
            // interval and counts, and those returned values, not the requested ones, go back to
            // the client.
            IEndpointIncomingRequest incoming = context.Incoming;
            CreateSubscriptionRequest request = (CreateSubscriptionRequest)incoming.Request;

            if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall)
            {
                TraceBase<TraceServerModuleInfo>.InterfaceCall("=> ServerManager.CreateSubscription");
                TraceBase<TraceServerModuleInfo>.InterfaceCall("RequestedPublishingInterval={0}", (object)request.RequestedPublishingInterval);
                TraceBase<TraceServerModuleInfo>.InterfaceCall("RequestedLifetimeCount={0}", (object)request.RequestedLifetimeCount);
                TraceBase<TraceServerModuleInfo>.InterfaceCall("RequestedMaxKeepAliveCount={0}", (object)request.RequestedMaxKeepAliveCount);
                TraceBase<TraceServerModuleInfo>.InterfaceCall("PublishingEnabled={0}", (object)request.PublishingEnabled);
            }

            // There is no catch here: an exception from SubscriptionManager leaves the method
            // without a response set by this code, and only the exit trace runs.
            try
            {
                // create the subscription.
                uint subscriptionId = 0;
                double revisedPublishingInterval = 0;
                uint revisedLifetimeCount = 0;
                uint revisedMaxKeepAliveCount = 0;

                SubscriptionManager.CreateSubscription(
					context,
                    request.RequestedPublishingInterval,
                    request.RequestedLifetimeCount,
                    request.RequestedMaxKeepAliveCount,
                    request.MaxNotificationsPerPublish,
                    request.PublishingEnabled,
                    request.Priority,
                    out subscriptionId,
                    out revisedPublishingInterval,
                    out revisedLifetimeCount,
                    out revisedMaxKeepAliveCount);

                // construct response.
                CreateSubscriptionResponse response = new CreateSubscriptionResponse()
                {
                    SubscriptionId = subscriptionId,
                    RevisedPublishingInterval = revisedPublishingInterval,
                    RevisedLifetimeCount = revisedLifetimeCount,
                    RevisedMaxKeepAliveCount = revisedMaxKeepAliveCount
                };

                incoming.Response = response;

                // send the response.
                OnAsyncRequestComplete(context, incoming, false);

            }
            finally
            {
                if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall) TraceBase<TraceServerModuleInfo>.InterfaceCall("<= ServerManager.CreateSubscription");
            }
        }

        /// <summary>
        /// Updates the subscription diagnostics.
        /// </summary>
        /// <param name="context">Context of the request.</param>
        /// <param name="created">If created, otherwise null.</param>
        /// <param name="publishingIntervalCount">The current size of the publish timer queue.</param>
        internal void UpdateSubscriptionDiagnostics(RequestContext context, bool? created, uint publishingIntervalCount)
        {
            // created has three states. True adds to both the current and the cumulated count,
            // false takes one from the current count, and null changes no counter and only records
            // publishingIntervalCount; two creates and one delete raise Current by 1 and Cumulated
            // by 2.
            lock (m_diagnostics)
            {
                // update diagnostics.
                if (created.HasValue)
                {
                    if (created.Value)
                    {
                        m_diagnostics.ServerDiagnosticsSummary.CurrentSubscriptionCount++;
                        m_diagnostics.ServerDiagnosticsSummary.CumulatedSubscriptionCount++;
                    }
                    else
                    {
                        m_diagnostics.ServerDiagnosticsSummary.CurrentSubscriptionCount--;
                    }
                }

                m_diagnostics.ServerDiagnosticsSummary.PublishingIntervalCount = publishingIntervalCount;
            }

            if (created.HasValue)
            {
                // Session counters use the session's own DiagnosticsLock, taken after the server
                // lock is released, so the two locks are never held together here; with no session
                // only the server totals change.
                Session session = context.Session;

                if (session != null)
                {
                    lock (session.DiagnosticsLock)
                    {
                        if (created.Value)
                        {
                            session.SessionDiagnostics.SessionDiagnostics.CurrentSubscriptionsCount++;
                        }
                        else
                        {
                            session.SessionDiagnostics.SessionDiagnostics.CurrentSubscriptionsCount--;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Enables or disables subscription publising.
        /// </summary>
        /// <param name="context">The context.</param>
        private void SetPublishingMode(RequestContext context)
        {
            IEndpointIncomingRequest incoming = context.Incoming;

            SetPublishingModeRequest request = (SetPublishingModeRequest)incoming.Request;

            if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall)
            {
                TraceBase<TraceServerModuleInfo>.InterfaceCall("=> ServerManager.SetPublishingMode");
                TraceBase<TraceServerModuleInfo>.InterfaceCall("PublishingEnabled={0}", (object)request.PublishingEnabled);
                TraceBase<TraceServerModuleInfo>.InterfaceCall("SubscriptionIds={0}", new Variant(request.SubscriptionIds));
            }

            DiagnosticInfoCollection diagnosticInfos = null;

            try
            {
                // A missing or empty id list fails the whole request with BadNothingToDo; because
                // it is thrown inside the try, the exit trace still runs.
                if (request.SubscriptionIds == null || request.SubscriptionIds.Count == 0)
                {
                    throw new StatusException(StatusCodes.BadNothingToDo);
                }

                StatusCodeCollection results = new StatusCodeCollection();

                // The collection created above is replaced by the out value, so results holds
                // whatever SubscriptionManager returns.
                SubscriptionManager.SetPublishingMode(
                    context,
                    request.PublishingEnabled,
                    request.SubscriptionIds,
                    out results);

                // create diagnostics.
                diagnosticInfos = UpdateDiagnostics(context, results);

                // construct response.
                SetPublishingModeResponse response = new SetPublishingModeResponse()
                {
                    Results = results,
                    DiagnosticInfos = diagnosticInfos
                };

                incoming.Response = response;

                // send response.
                OnAsyncRequestComplete(context, incoming, false);

            }
            finally
            {
                if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall) TraceBase<TraceServerModuleInfo>.InterfaceCall("<= ServerManager.SetPublishingMode");
            }
        }

        /// <summary>
        /// Modifies an existing subscription.
        /// </summary>
        /// <param name="context">The context.</param>
        private void ModifySubscription(RequestContext context)
        {
            IEndpointIncomingRequest incoming = context.Incoming;
            ModifySubscriptionRequest request = (ModifySubscriptionRequest)incoming.Request;

            if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall)
            {
                TraceBase<TraceServerModuleInfo>.InterfaceCall("=> ServerManager.ModifySubscription");
                TraceBase<TraceServerModuleInfo>.InterfaceCall("SubscriptionId={0}", (object)request.SubscriptionId);
                TraceBase<TraceServerModuleInfo>.InterfaceCall("RequestedPublishingInterval={0}", (object)request.RequestedPublishingInterval);
                TraceBase<TraceServerModuleInfo>.InterfaceCall("RequestedLifetimeCount={0}", (object)request.RequestedLifetimeCount);
                TraceBase<TraceServerModuleInfo>.InterfaceCall("RequestedMaxKeepAliveCount={0}", (object)request.RequestedMaxKeepAliveCount);
            }

            try
            {

                // modify the subscription.
                double revisedPublishingInterval = 0;
                uint revisedLifetimeCount = 0;
                uint revisedMaxKeepAliveCount = 0;

                // Same pattern as CreateSubscription, applied to an existing id; the publishing
                // enabled flag is not part of this request, only the interval, counts,
                // notification limit and priority.
                SubscriptionManager.ModifySubscription(
                    context,
                    request.SubscriptionId,
                    request.RequestedPublishingInterval,
                    request.RequestedLifetimeCount,
                    request.RequestedMaxKeepAliveCount,
                    request.MaxNotificationsPerPublish,
                    request.Priority,
                    out revisedPublishingInterval,
                    out revisedLifetimeCount,
                    out revisedMaxKeepAliveCount);

                // construct response.
                ModifySubscriptionResponse response = new ModifySubscriptionResponse()
                {
                    RevisedPublishingInterval = revisedPublishingInterval,
                    RevisedLifetimeCount = revisedLifetimeCount,
                    RevisedMaxKeepAliveCount = revisedMaxKeepAliveCount
                };

                incoming.Response = response;

                // send response.
                OnAsyncRequestComplete(context, incoming, false);

            }
            finally
            {
                if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall) TraceBase<TraceServerModuleInfo>.InterfaceCall("<= ServerManager.ModifySubscription");
            }
        }

        /// <summary>
        /// Deletes one or more subscriptions.
        /// </summary>
        /// <param name="context">The context.</param>
        private void DeleteSubscription(RequestContext context)
        {
            IEndpointIncomingRequest incoming = context.Incoming;
            DeleteSubscriptionsRequest request = (DeleteSubscriptionsRequest)incoming.Request;

            if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall)
            {
                TraceBase<TraceServerModuleInfo>.InterfaceCall("=> ServerManager.DeleteSubscriptions");
                TraceBase<TraceServerModuleInfo>.InterfaceCall("SubscriptionIds={0}", new Variant(request.SubscriptionIds));
            }

            // Unlike the other handlers, validation and the cancellation check run before the try,
            // so a BadNothingToDo thrown here leaves without the exit trace.
            if (request.SubscriptionIds == null || request.SubscriptionIds.Count == 0)
            {
                throw new StatusException(StatusCodes.BadNothingToDo);
            }

            if (context.OperationStatus == StatusCodes.BadRequestCancelledByClient)
            {
                // A request cancelled by the client is dropped before any subscription is deleted,
                // and no response is set here.
                return;
            }

            // delete the subscription.
            StatusCodeCollection results;

            // Deletion runs outside the try, so its exceptions propagate directly; the catch below
            // covers only building and sending the response.
            SubscriptionManager.DeleteSubscriptions(
                context,
                request.SubscriptionIds,
                out results);

            // Diagnostics are also built before the try, so a failure here propagates without an
            // error response being sent.
            DiagnosticInfoCollection diagnosticInfos = UpdateDiagnostics(context, results);

            try
            {
                // construct response.
                DeleteSubscriptionsResponse response = new DeleteSubscriptionsResponse()
                {
                    Results = results,
                    DiagnosticInfos = diagnosticInfos
                };

                incoming.Response = response;

                // send response.
                OnAsyncRequestComplete(context, incoming, false);
            }
            catch (Exception e)
            {
                lock (m_diagnostics)
                {
                    m_diagnostics.ServerDiagnosticsSummary.RejectedSessionCount++;

                    if (IsSecurityError(e))
                    {
                        m_diagnostics.ServerDiagnosticsSummary.SecurityRejectedSessionCount++;
                    }
                }

                // construct error response.
                if (context != null)
                {
                    // The error response is sent and the exception is then rethrown, so the caller
                    // sees the failure too.
                    OnAsyncRequestError(context, incoming, false, e);
                }
                throw;
            }
            finally
            {
                if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall) TraceBase<TraceServerModuleInfo>.InterfaceCall("<= ServerManager.DeleteSubscription");
            }
        }

        /// <summary>
        /// Transfers subscriptions between sessions.
        /// </summary>
        /// <param name="context">The context.</param>
        private void TransferSubscriptions(RequestContext context)
        {
            IEndpointIncomingRequest incoming = context.Incoming;
            TransferSubscriptionsRequest request = (TransferSubscriptionsRequest)incoming.Request;

            if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall)
            {
                TraceBase<TraceServerModuleInfo>.InterfaceCall("=> ServerManager.TransferSubscriptions");
                TraceBase<TraceServerModuleInfo>.InterfaceCall("SubscriptionIds={0}", new Variant(request.SubscriptionIds));
            }

            DiagnosticInfoCollection diagnosticInfos = null;

            try
            {

                // validate request.
                if (request.SubscriptionIds == null || request.SubscriptionIds.Count == 0)
                {
                    // Thrown inside the try, so an empty request still writes the exit trace.
                    throw new StatusException(StatusCodes.BadNothingToDo);
                }

                // transfers the subscritpions.
                TransferResultCollection results;

                // SendInitialValues from the client is passed through unchanged to the
                // subscription manager.
                SubscriptionManager.TransferSubscriptions(
                    context,
                    request.SubscriptionIds,
                    request.SendInitialValues,
                    out results);

                // construct diagnostic info.
                bool diagnosticsExist = false;

                // Stops at the first result carrying diagnostics, since one is enough to build
                // diagnostic infos for all results; with none, diagnosticInfos stays null.
                for (int ii = 0; ii < results.Count; ii++)
                {
                    if (results[ii].StatusCode.Diagnostics != null)
                    {
                        diagnosticsExist = true;
                        break;
                    }
                }

                if (diagnosticsExist)
                {
                    diagnosticInfos = CreateDiagnostics(context, from c in results select c.StatusCode);
                }

                // construct response.
                TransferSubscriptionsResponse response = new TransferSubscriptionsResponse()
                {
                    DiagnosticInfos = diagnosticInfos,
                    Results = results
                };

                incoming.Response = response;

                // send response.
                OnAsyncRequestComplete(context, incoming, false);

            }
            finally
            {
                if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall) TraceBase<TraceServerModuleInfo>.InterfaceCall("<= ServerManager.TransferSubscriptions");
            }
        }

        /// <summary>
        /// Sends a republish message for a subscription.
        /// </summary>
        /// <param name="context">The context.</param>
        private void Republish(RequestContext context)
        {
            IEndpointIncomingRequest incoming = context.Incoming;
            RepublishRequest request = (RepublishRequest)incoming.Request;

            if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall)
            {
                TraceBase<TraceServerModuleInfo>.InterfaceCall("=> ServerManager.Republish");
                TraceBase<TraceServerModuleInfo>.InterfaceCall("SubscriptionId={0}", (object)request.SubscriptionId);
                TraceBase<TraceServerModuleInfo>.InterfaceCall("RetransmitSequenceNumber={0}", (object)request.RetransmitSequenceNumber);
            }

            try
            {

                // republish message from the subscriptoin queue.
                NotificationMessage message = SubscriptionManager.Republish(
                    context,
                    request.SubscriptionId,
                    request.RetransmitSequenceNumber);

                // construct response.
                RepublishResponse response = new RepublishResponse() { NotificationMessage = message };
                incoming.Response = response;

                // send response.
                OnAsyncRequestComplete(context, incoming, false);

            }
            finally
            {
                if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall) TraceBase<TraceServerModuleInfo>.InterfaceCall("<= ServerManager.Republish");
            }
        }
        #endregion
    }
}
