/*
 * Implements the ModifyMonitoredItems and SetMonitoringMode service calls of ServerManager. Each
 * call has a Begin method that validates the request and opens at most one transaction per IO
 * manager or event manager. Transactions report per-item results through completion callbacks, and
 * an End step builds the response. A request-specific async data object carries the context,
 * subscription, request and result list between these methods, and result writes paired with
 * OperationComplete are done under a lock on it. Whichever path sees OperationComplete return
 * true, the synchronous Begin or a callback, calls the matching End method. ModifyEventMonitoring
 * separately raises the EventMonitoringModified event.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using NormeTra.UaBase;
using NormeTra.UaServer.Model;
using NormeTra.UaBase.Security;

namespace NormeTra.UaServer
{
    /// <summary>
    /// The implementation of the server main class.
    /// </summary>
    public partial class ServerManager : SessionServerBase, IServerMethods, IServerConfigurationMethods, ITraceObjectMethods
    {
        #region IServerImplementation Members

        /// <summary>
        /// Validates the request, resolves each monitored item and routes it to a data or event
        /// transaction, submits the modifications, then finishes every transaction it opened. It
        /// returns without a response unless all items were already settled synchronously;
        /// otherwise the completion callbacks finish the request. Exceptions are not caught here
        /// and propagate to the caller after the exit trace.
        /// </summary>
        private void BeginModifyMonitoredItems(RequestContext context)
        {
            if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall)
            {
                #region Trace
                TraceBase<TraceServerModuleInfo>.InterfaceCall("=> ServerManager.BeginModifyMonitoredItems");
                #endregion
            }

            try
            {
                // get incoming and request.
                IEndpointIncomingRequest incoming = context.Incoming;
                // The cast throws InvalidCastException if any other request type reaches this
                // method.
                ModifyMonitoredItemsRequest request = (ModifyMonitoredItemsRequest)incoming.Request;

                #region Data Validation: Step 1 - Return General Errors
                // These general checks reject the whole call with a single status before any
                // per-item work or transaction is started.
                if (request.ItemsToModify == null || request.ItemsToModify.Count == 0)
                {
                    throw new StatusException(StatusCodes.BadNothingToDo);
                }

                // Rejects values outside the enum range from Source to Neither, for example a raw
                // integer cast from the wire that matches no defined member.
                if (request.TimestampsToReturn < TimestampsToReturn.Source
                 || request.TimestampsToReturn > TimestampsToReturn.Neither)
                {
                    throw new StatusException(StatusCodes.BadTimestampsToReturnInvalid);
                }

                // The per-call limit comes from the session limits, so a request with more items
                // than allowed fails as a whole instead of being truncated.
                if (request.ItemsToModify.Count > m_sessionLimits.MaxMonitoredItemsPerCall)
                {
                    throw new StatusException(StatusCodes.BadTooManyOperations);
                }
                #endregion

                #region Trace
                if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall)
                {
                    TraceBase<TraceServerModuleInfo>.InterfaceCall("SubscriptionId={0}", request.SubscriptionId);
                    TraceBase<TraceServerModuleInfo>.InterfaceCall("ItemsToModify.Count={0}", request.ItemsToModify.Count);

                    // Distinct collapses repeated IDs in the trace only, so IDs 5, 5, 7 are logged
                    // as [5, 7]; the loop below still processes all three entries.
                    TraceBase<TraceServerModuleInfo>.InterfaceCall("MonitoredItemIds={0}",
                        new Variant(new List<uint>(
                            request.ItemsToModify.
                                Select(i => i.MonitoredItemId).
                                Distinct())));
                }
                #endregion

                #region Initial Data Validation and Matching Monitored Item Factory (per monitored item)
                // The loop appends exactly one entry per requested item, either a final error or a
                // null placeholder, so a result's position always equals the item's index ii. The
                // callbacks rely on this when they write to Results[operationHandle.Index].
                MonitoredItemModifyResultCollection results = new MonitoredItemModifyResultCollection(request.ItemsToModify.Count);

                // Items are split by kind because data and event items go through different
                // subscription methods and different manager transactions.
                List<MonitoredItemOperationHandle> dataItemsToModify = new List<MonitoredItemOperationHandle>(request.ItemsToModify.Count);
                List<MonitoredItemOperationHandle> eventItemsToModify = new List<MonitoredItemOperationHandle>();

                // Caches one open transaction per manager, so items served by the same IO or event
                // manager share a single transaction.
                Dictionary<IIOManager, TransactionHandle> dataTransactions = new Dictionary<IIOManager, TransactionHandle>();
                Dictionary<IEventManager, TransactionHandle> eventTransactions = new Dictionary<IEventManager, TransactionHandle>();

                #region Step 2 - Verify if subscription is valid.
                // Throws a StatusException for an unusable subscription, which fails the whole
                // call before any item is touched.
                Subscription subscription = SubscriptionManager.GetSubscription(context, request.SubscriptionId, true);
                #endregion

                // construct add operation handle.
                ModifyMonitoredItemsAsyncRequestData data = new ModifyMonitoredItemsAsyncRequestData()
                {
                    Context     = context,
                    Incoming    = incoming,
                    Request     = request,
                    Subscription = subscription,
                    Results     = results,
                    OperationCount = request.ItemsToModify.Count,
                };

                // Becomes true once any OperationComplete call in this method returns true; this
                // method then calls End itself because no callback is left to do it.
                bool unlockOperation = false;

                for (int ii = 0; ii < request.ItemsToModify.Count; ii++)
                { 
                    EventFilter eventFilter = null;

                    // The item is treated as an event item only when the new filter's body is an
                    // EventFilter; a null filter or any other filter type sends it down the data
                    // path.
                    if (!ExtensionObject.IsNull(request.ItemsToModify[ii].RequestedParameters.Filter))
                    {
                        eventFilter = request.ItemsToModify[ii].RequestedParameters.Filter.Body as EventFilter;
                    }                   

                    // A null handle means the ID is unknown in this subscription.
                    MonitoredItemHandle itemHandle = subscription.GetMonitoredItem(request.ItemsToModify[ii].MonitoredItemId);

                    if (itemHandle == null)
                    {
                        // Takes the same lock the completion callbacks take, because callbacks for
                        // items already enlisted may run concurrently with this loop.
                        lock (data)
                        {
                            results.Add(new MonitoredItemModifyResult() { StatusCode = StatusCodes.BadMonitoredItemIdInvalid });
                            // OperationComplete is evaluated first so it is never skipped by
                            // short-circuiting; the OR keeps the flag true once it has been set.
                            unlockOperation = data.OperationComplete() || unlockOperation;
                        }

                        // Skips the placeholder append at the loop end, because this item's final
                        // result was just added at index ii.
                        continue;
                    }

                    if (eventFilter == null)
                    {
                        TransactionHandle transaction = null;

                        // choose the most efficient way to read the value.
                        if (!dataTransactions.TryGetValue(itemHandle.IOManager, out transaction))
                        {
                            // Opens a transaction on the item's IO manager only the first time
                            // that manager is seen. The full request item count is passed as its
                            // size, an upper bound on how many items that manager will receive.
                            // The transaction later calls OnModifyDataMonitoredItemComplete with
                            // data as its callback state.
                            StatusCode error = itemHandle.IOManager.BeginDataTransaction(
                                context,
                                (uint)request.ItemsToModify.Count,
                                0,
                                request.TimestampsToReturn,
                                TransactionType.ModifyMonitoredItems,
                                OnModifyDataMonitoredItemComplete,
                                data,
                                out transaction);

                            // When the transaction cannot be opened, only this item fails. No
                            // dictionary entry is stored, so the next item for the same manager
                            // tries BeginDataTransaction again.
                            if (StatusCode.IsBad(error))
                            {
                                lock (data)
                                {
                                    results.Add(new MonitoredItemModifyResult() { StatusCode = error });
                                    unlockOperation = data.OperationComplete() || unlockOperation;
                                }
                                continue;
                            }

                            dataTransactions.Add(itemHandle.IOManager, transaction);
                        }

                        // The handle records the request index and the shared transaction; the
                        // null placeholder appended after this branch is overwritten later by a
                        // callback or by a synchronous error.
                        dataItemsToModify.Add(new MonitoredItemOperationHandle(itemHandle) { Index = ii, Transaction = transaction });
                    }
                    else
                    {
                        // The event path mirrors the data path but enlists items with the item's
                        // event manager, which calls back OnModifyEventMonitoredItemComplete.
                        TransactionHandle transaction = null;

                        // choose the most efficient way to read the value.
                        if (!eventTransactions.TryGetValue(itemHandle.EventManager, out transaction))
                        {
                            StatusCode error = itemHandle.EventManager.BeginEventTransaction(
                                context,
                                (uint)request.ItemsToModify.Count,
                                TransactionType.ModifyMonitoredItems,
                                OnModifyEventMonitoredItemComplete,
                                data,
                                out transaction);

                            if (StatusCode.IsBad(error))
                            {
                                lock (data)
                                {
                                    results.Add(new MonitoredItemModifyResult() { StatusCode = error });
                                    unlockOperation = data.OperationComplete() || unlockOperation;
                                }

                                continue;
                            }

                            eventTransactions.Add(itemHandle.EventManager, transaction);
                        }

                        // Each event item shares its manager's cached transaction, exactly as on
                        // the data path.
                        eventItemsToModify.Add(new MonitoredItemOperationHandle(itemHandle) { Index = ii, Transaction = transaction });
                    }

                    // set a placeholder for the results so it is easy to fill them in asynchronously.
                    results.Add(null);
                }
                #endregion

                #region Process Items With A Data Transaction (per monitored item)
                if (dataItemsToModify.Count > 0)
                {
                    for (int ii = 0; ii < dataItemsToModify.Count; ii++)
                    {
                        MonitoredItemOperationHandle operationHandle = dataItemsToModify[ii];

                        // Submits the change within the item's transaction; a good status means
                        // the outcome arrives later through the completion callback.
                        StatusCode error = subscription.ModifyDataMonitoredItem(
                            context,
                            request.TimestampsToReturn,
                            operationHandle,
                            request.ItemsToModify[operationHandle.Index]);

                        if (StatusCode.IsBad(error))
                        {
                            lock (data)
                            {
                                // The error overwrites the placeholder at the item's original
                                // index, and the item counts as completed immediately.
                                results[operationHandle.Index] = new MonitoredItemModifyResult() { StatusCode = error };
                                unlockOperation = data.OperationComplete() || unlockOperation;
                            }
                        }
                    }
                }

                // Transactions are finished only after all their items have been enlisted, which
                // lets each manager handle its items as one batch.
                foreach (KeyValuePair<IIOManager, TransactionHandle> transaction in dataTransactions)
                {
                    transaction.Key.FinishDataTransaction(transaction.Value);
                }
                #endregion

                #region Process Items With An Event Transaction (per monitored item)
                if (eventItemsToModify.Count > 0)
                {
                    for (int ii = 0; ii < eventItemsToModify.Count; ii++)
                    {
                        MonitoredItemOperationHandle operationHandle = eventItemsToModify[ii];

                        // Event modifications take no timestamps argument, unlike the data path.
                        StatusCode error = subscription.ModifyEventMonitoredItem(
                            context,
                            operationHandle,
                            request.ItemsToModify[operationHandle.Index]);

                        if (StatusCode.IsBad(error))
                        {
                            lock (data)
                            {
                                // Writes the error into the placeholder slot under the shared lock
                                // so it cannot race a callback writing other slots.
                                results[operationHandle.Index] = new MonitoredItemModifyResult() { StatusCode = error };
                                unlockOperation = data.OperationComplete() || unlockOperation;
                            }
                        }
                    }                    
                }

                // Event transactions are finished after the data transactions, once all event
                // items have been enlisted.
                foreach (KeyValuePair<IEventManager, TransactionHandle> transaction in eventTransactions)
                {
                    transaction.Key.FinishEventTransaction(transaction.Value);
                }
                #endregion

                #region delayed response
                // need to end the request explicitly for async queues. Albeit deferred,
                // the Begin function is expected to check the results vector for entries in order to 
                // go forward for a results/diagnostic vector composition.
                if (unlockOperation)
                {
                    // Passes doNotBlockThread as false because this runs on the request's own
                    // thread rather than inside a manager callback.
                    EndModifyMonitoredItems(data, false);
                }
                #endregion
            }
            finally
            {
                #region Trace
                if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall)
                {
                    TraceBase<TraceServerModuleInfo>.InterfaceCall("<= ServerManager.BeginModifyMonitoredItems");
                }
                #endregion
            }
        }

        /// <summary>
        /// Called by an IO manager transaction for each data item it has processed. It lets the
        /// subscription turn the raw DataMonitoringResult into the item's modify result, stores
        /// that result at the item's index, and finishes the request when this was the last
        /// outstanding operation.
        /// </summary>
        private void OnModifyDataMonitoredItemComplete(
            MonitoredItemOperationHandle operationHandle,
            object callbackData,
            DataMonitoringResult result,
            bool doNotBlockThread)
        {
            #region Trace
            if (TraceBase<TraceServerModuleInfo>.IncludeProgramFlow)
            {
                TraceBase<TraceServerModuleInfo>.ProgramFlow("=> ServerManager.OnModifyDataMonitoredItemComplete");
            }
            #endregion

            try
            {
                // The callback state is the data object passed to BeginDataTransaction in
                // BeginModifyMonitoredItems.
                ModifyMonitoredItemsAsyncRequestData data = callbackData as ModifyMonitoredItemsAsyncRequestData;

                bool unlockOperation = false;

                // Runs outside the lock, so only the result store and the completion count are
                // serialized with other callbacks.
                MonitoredItemModifyResult modifyResult = data.Subscription.ModifyDataMonitoredItemComplete(
                    data.Context,
                    operationHandle,
                    data.Request.TimestampsToReturn,
                    result);

                lock (data)
                {
                    // Replaces the null placeholder left by BeginModifyMonitoredItems for this
                    // item.
                    data.Results[operationHandle.Index] = modifyResult;
                    unlockOperation = data.OperationComplete() || unlockOperation;
                }

                #region Delayed response
                // Only the call that completes the final operation sends the response, passing
                // through the manager's doNotBlockThread flag.
                if (unlockOperation)
                {
                    EndModifyMonitoredItems(data, doNotBlockThread);
                }
                #endregion
            }
            catch (Exception exception)
            {
                #region Trace
                // The exception is traced and swallowed so it does not propagate into the calling
                // manager.
                TraceBase<TraceServerModuleInfo>.Error(exception, "Unexpected error processing OnModifyDataMonitoredItemComplete.");
                #endregion
            }
            finally
            {
                #region Trace
                if (TraceBase<TraceServerModuleInfo>.IncludeProgramFlow)
                {
                    TraceBase<TraceServerModuleInfo>.ProgramFlow("<= ServerManager.OnModifyDataMonitoredItemComplete");
                }
                #endregion
            }
        }

        /// <summary>
        /// The event counterpart of OnModifyDataMonitoredItemComplete: the subscription converts
        /// the EventMonitoringResult, and the result is stored at the item's index under the shared
        /// lock.
        /// </summary>
        private void OnModifyEventMonitoredItemComplete(
           MonitoredItemOperationHandle operationHandle,
           object callbackData,
           EventMonitoringResult result,
           bool doNotBlockThread)
        {
            #region Trace
            if (TraceBase<TraceServerModuleInfo>.IncludeProgramFlow)
            {
                TraceBase<TraceServerModuleInfo>.ProgramFlow("=> ServerManager.OnModifyEventMonitoredItemComplete");
            }
            #endregion

            try
            {
                ModifyMonitoredItemsAsyncRequestData data = callbackData as ModifyMonitoredItemsAsyncRequestData;

                bool unlockOperation = false;

                // The event completion takes no timestamps setting, matching
                // ModifyEventMonitoredItem.
                MonitoredItemModifyResult modifyResult = data.Subscription.ModifyEventMonitoredItemComplete(
                    data.Context,
                    operationHandle,
                    result);

                lock (data)
                {
                    // Uses the same index convention as the data callback, so data and event
                    // results interleave in request order.
                    data.Results[operationHandle.Index] = modifyResult;
                    unlockOperation = data.OperationComplete() || unlockOperation;
                }

                #region Delayed response
                if (unlockOperation)
                {
                    // Reached only by the call whose OperationComplete returned true.
                    EndModifyMonitoredItems(data, doNotBlockThread);
                }
                #endregion
            }
            catch (Exception exception)
            {
                #region Trace
                TraceBase<TraceServerModuleInfo>.Error(exception, "Unexpected error processing OnModifyEventMonitoredItemComplete.");
                #endregion
            }
            finally
            {
                #region Trace
                if (TraceBase<TraceServerModuleInfo>.IncludeProgramFlow)
                {
                    TraceBase<TraceServerModuleInfo>.ProgramFlow("<= ServerManager.OnModifyEventMonitoredItemComplete");
                }
                #endregion
            }
        }

        /// <summary>
        /// Builds and dispatches the ModifyMonitoredItems response from the collected results. It
        /// runs once per request, either from Begin or from the last callback, and any exception is
        /// reported through OnAsyncRequestError instead of being thrown.
        /// </summary>
        private void EndModifyMonitoredItems(ModifyMonitoredItemsAsyncRequestData data, bool doNotBlockThread)
        {
            if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall)
            {
                #region Trace
                TraceBase<TraceServerModuleInfo>.InterfaceCall("=> ServerManager.EndModifyMonitoredItems");
                #endregion
            }

            try
            {
                #region Trace
                if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall)
                {
                    TraceBase<TraceServerModuleInfo>.InterfaceCall("ModifyMonitoredItemsResults={0}",
                        new Variant(new List<StatusCode>(
                            data.Results.Select(i => i.StatusCode))));
                }
                #endregion

                #region check if a response was already sent.
                // If the request was already cancelled, its outcome has been reported elsewhere,
                // so no response is built.
                if (data.Context.OperationStatus == StatusCodes.BadRequestCancelledByRequest)
                {
                    return;
                }
                #endregion

                #region if needed, set unexpected errors to bad operation.
                bool diagnosticsExists = false;

                // Any slot still null was never filled by an error or a callback; it is reported
                // as BadUnexpectedError so the response has a status for every item.
                for (int ii = 0; ii < data.Results.Count; ii++)
                {
                    //Verfiy the results for potential errors.
                    if (data.Results[ii] == null)
                    {
                        data.Results[ii] = new MonitoredItemModifyResult() { StatusCode = StatusCodes.BadUnexpectedError };
                    }

                    // Determine, if diagnostics information was set.
                    if (data.Results[ii].StatusCode.Diagnostics != null)
                    {
                        // Diagnostics are created only when at least one status carries them;
                        // otherwise DiagnosticInfos keeps whatever value the data object already
                        // holds.
                        diagnosticsExists = true;
                    }
                }
                #endregion

                #region Create diagnostics
                // Create diagnostic infos if the client requested them.
                if (diagnosticsExists)
                {
                    // Diagnostics are derived from the statuses in result order, so they line up
                    // index by index with Results.
                    data.DiagnosticInfos = CreateDiagnostics(
                        data.Context,
                        data.Results.Select(c => c.StatusCode));
                }
                #endregion

                #region Response
                ModifyMonitoredItemsResponse response = new ModifyMonitoredItemsResponse()
                {
                    Results = data.Results,
                    DiagnosticInfos = data.DiagnosticInfos
                };

                // The response is attached to the incoming request before OnAsyncRequestComplete
                // is called to complete it.
                data.Incoming.Response = response;

                OnAsyncRequestComplete(data.Context, data.Incoming, doNotBlockThread);
                #endregion
            }
            catch (Exception exception)
            {
                // Routes a failure while building or sending the response into the async error
                // path with the same doNotBlockThread flag.
                OnAsyncRequestError(data.Context, data.Incoming, doNotBlockThread, exception);
            }
            finally
            {
                #region Trace
                if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall)
                {
                    TraceBase<TraceServerModuleInfo>.InterfaceCall("<= ServerManager.EndModifyMonitoredItems");
                }
                #endregion
            }
        }
        #endregion

        #region MonitoredItem Interface
        /// <summary>
        /// Raised when the monitoring is modified.
        /// </summary>
        /// <param name="result">The result of the modify operation.</param>
        /// <param name="itemHandle">The operations context.</param>
        /// <param name="settings">The modify settings from the request.</param>
        public virtual void ModifyEventMonitoring(
            EventMonitoringResult result,
            MonitoredItemOperationHandle itemHandle,
            MonitoredItemModifyRequest settings)
        {
            // Copies the event delegate to a local, so a subscriber removed after the null check
            // cannot cause a null invocation.
            EventHandler<ModifyEventMonitoredItemEventArgs> handler = EventMonitoringModified;

            // With no subscribers nothing is raised and nothing is traced.
            if (handler != null)
            {
                #region Trace
                if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall)
                {
                    TraceBase<TraceServerModuleInfo>.InterfaceCall("=> ServerManager.EventMonitoringModified(NodeId={0}, MonitoredItemId={1}, StatusCode={2})",
                        itemHandle.NodeId,
                        itemHandle.MonitoredItemId,
                        result.StatusCode);
                }
                #endregion

                // Handlers run synchronously on the caller's thread, so a slow or throwing handler
                // affects the caller directly.
                handler(this, new ModifyEventMonitoredItemEventArgs()
                {
                    ItemHandle = itemHandle,
                    Request = settings,
                    Result = result
                });

                #region Trace
                if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall)
                {
                    TraceBase<TraceServerModuleInfo>.InterfaceCall("<= ServerManager.EventMonitoringModified");
                }
                #endregion
            }
        }  
        #endregion

        #region MonitoredItem SetMonitoringMode Interface

        /// <summary>
        /// Applies one monitoring mode to a list of monitored items in a subscription. It uses the
        /// same enlist, submit, finish and complete pattern as BeginModifyMonitoredItems, but one
        /// callback serves data and event items alike. Results are plain status codes.
        /// </summary>
        private void BeginSetMonitoringMode(RequestContext context)
        {
            if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall)
            {
                #region Trace
                TraceBase<TraceServerModuleInfo>.InterfaceCall("=> ServerManager.BeginSetMonitoringMode");
                #endregion
            }

            try
            {
                // get incoming and request.
                IEndpointIncomingRequest incoming = context.Incoming;
                SetMonitoringModeRequest request = (SetMonitoringModeRequest)incoming.Request;

                #region Data Validation: Step 1 - Return General Errors
                // An empty or missing ID list fails the whole call before the subscription is
                // looked up.
                if (request.MonitoredItemIds == null || request.MonitoredItemIds.Count == 0)
                {
                    throw new StatusException(StatusCodes.BadNothingToDo);
                }

                // Uses the same per-call item limit as ModifyMonitoredItems.
                if (request.MonitoredItemIds.Count > m_sessionLimits.MaxMonitoredItemsPerCall)
                {
                    throw new StatusException(StatusCodes.BadTooManyOperations);
                }
                #endregion

                #region Trace
                if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall)
                {
                    TraceBase<TraceServerModuleInfo>.InterfaceCall("SubscriptionId={0}", request.SubscriptionId);
                    TraceBase<TraceServerModuleInfo>.InterfaceCall("SubscriptionId={0}", request.MonitoringMode);

                    TraceBase<TraceServerModuleInfo>.InterfaceCall("MonitoredItemIds={0}",
                        new Variant(request.MonitoredItemIds));
                }
                #endregion

                #region Initial Data Validation and Matching Monitored Item Factory (per monitored item)
                StatusCodeCollection results = new StatusCodeCollection(request.MonitoredItemIds.Count);

                List<MonitoredItemOperationHandle> itemsToModify = new List<MonitoredItemOperationHandle>(request.MonitoredItemIds.Count);

                Dictionary<IIOManager, TransactionHandle> dataTransactions = new Dictionary<IIOManager, TransactionHandle>();
                Dictionary<IEventManager, TransactionHandle> eventTransactions = new Dictionary<IEventManager, TransactionHandle>();

                // determine the subscription to modify.
                Subscription subscription = null;

                #region Step 2 - Verify if subscription is valid.
                try
                {
                    // The lookup is wrapped so that one specific failure can be reported
                    // differently from the others.
                    subscription = SubscriptionManager.GetSubscription(context, request.SubscriptionId, true);
                }
                catch (StatusException e)
                {
                    // An access-denied lookup is reported as BadSubscriptionIdInvalid, keeping the
                    // original diagnostics. Every other status is rethrown unchanged.
                    if (e.StatusCode.Code == StatusCodes.BadUserAccessDenied)
                    {
                        throw new StatusException(new StatusCode(StatusCodes.BadSubscriptionIdInvalid, new Diagnostics(e.SymbolicId, e.NamespaceUri, e.LocalizedText, e.AdditionalInfo, e.InnerStatus)));
                    }
                    else
                    {
                        throw;
                    }
                }     
                #endregion

                // construct add operation handle.
                SetMonitoringModeAsyncRequestData data = new SetMonitoringModeAsyncRequestData()
                {
                    Context = context,
                    Incoming = incoming,
                    Request = request,
                    Subscription = subscription,
                    Results = results,
                    OperationCount = request.MonitoredItemIds.Count
                };

                // Set when an OperationComplete call here returns true, meaning no outstanding
                // callback remains to finish the request.
                bool unlockOperation = false;

                for (int ii = 0; ii < request.MonitoredItemIds.Count; ii++)
                {
                    // verify monitored item.
                    MonitoredItemHandle itemHandle = subscription.GetMonitoredItem(request.MonitoredItemIds[ii]);

                    // Unknown IDs get their final status immediately, at the index matching their
                    // position in MonitoredItemIds.
                    if (itemHandle == null)
                    {
                        lock (data)
                        {
                            results.Add(StatusCodes.BadMonitoredItemIdInvalid);
                            unlockOperation = data.OperationComplete() || unlockOperation;
                        }

                        continue;
                    }

                    // Unlike ModifyMonitoredItems, the route is chosen by the stored item type,
                    // not by a filter in the request.
                    if (itemHandle.ItemType == MonitoredItemType.DataChange)
                    {
			            TransactionHandle transaction = null;

                        // choose the most efficient way to read the value.
                        if (!dataTransactions.TryGetValue(itemHandle.IOManager, out transaction))
                        {
                            // TimestampsToReturn.Neither is passed because a monitoring mode
                            // change returns no values; completions arrive at
                            // OnSetMonitoringModeComplete.
                            StatusCode error = itemHandle.IOManager.BeginDataTransaction(
                                context,
                                (uint)request.MonitoredItemIds.Count,
                                0,
                                TimestampsToReturn.Neither,
                                TransactionType.SetMonitoringMode,
                                OnSetMonitoringModeComplete,
                                data,
                                out transaction);

                            // Only this item fails; a later item for the same manager retries
                            // opening the transaction because nothing was cached.
                            if (StatusCode.IsBad(error))
                            {
                                lock (data)
                                {
                                    results.Add(error);
                                    unlockOperation = data.OperationComplete() || unlockOperation;
                                }

                                continue;
                            }

                            dataTransactions.Add(itemHandle.IOManager, transaction);
                        }

                        // Data and event handles share one list, because both are processed
                        // through the same subscription.SetMonitoringMode call.
                        itemsToModify.Add(new MonitoredItemOperationHandle(itemHandle) { Index = ii, Transaction = transaction });
                    }
                    else
                    {
                        TransactionHandle transaction = null;

                        // choose the most efficient way to read the value.
                        if (!eventTransactions.TryGetValue(itemHandle.EventManager, out transaction))
                        {
                            // Event transactions report to the same OnSetMonitoringModeComplete
                            // callback as data transactions.
                            StatusCode error = itemHandle.EventManager.BeginEventTransaction(
                                context,
                                (uint)request.MonitoredItemIds.Count,
                                TransactionType.SetMonitoringMode,
                                OnSetMonitoringModeComplete,
                                data,
                                out transaction);

                            if (StatusCode.IsBad(error))
                            {
                                lock (data)
                                {
                                    results.Add(error);
                                    unlockOperation = data.OperationComplete() || unlockOperation;
                                }

                                continue;
                            }

                            eventTransactions.Add(itemHandle.EventManager, transaction);
                        }

                        // The BadUnexpectedError appended after this branch is a placeholder;
                        // StatusCode cannot be null, so this status marks a slot not yet filled
                        // and is what remains if nothing overwrites it.
                        itemsToModify.Add(new MonitoredItemOperationHandle(itemHandle) { Index = ii, Transaction = transaction });
                    }

                    // set a placeholder for the results so it is easy to fill them in asynchronously.
                    results.Add(StatusCodes.BadUnexpectedError);
                }
                #endregion

                #region Process Items (per monitored item)
                if (itemsToModify.Count > 0)
                {
                    for (int ii = 0; ii < itemsToModify.Count; ii++)
                    {
                        MonitoredItemOperationHandle operationHandle = itemsToModify[ii];

                        // A good status means the final result arrives later through
                        // OnSetMonitoringModeComplete.
                        StatusCode error = subscription.SetMonitoringMode(context, operationHandle, request.MonitoringMode);

                        if (StatusCode.IsBad(error))
                        {
                            lock (data)
                            {
                                // Overwrites the placeholder at the item's original index and
                                // counts the item as completed.
                                results[operationHandle.Index] = error;
                                unlockOperation = data.OperationComplete() || unlockOperation;
                            }
                        }
                    }
                }

                // All data transactions are finished before the event transactions, and only after
                // every item has been submitted.
                foreach (KeyValuePair<IIOManager, TransactionHandle> transaction in dataTransactions)
                {
                    transaction.Key.FinishDataTransaction(transaction.Value);
                }

                foreach (KeyValuePair<IEventManager, TransactionHandle> transaction in eventTransactions)
                {
                    transaction.Key.FinishEventTransaction(transaction.Value);
                }                
                #endregion

                #region delayed response
                // need to end the request explicitly for async queues. Albeit deferred,
                // the Begin function is expected to check the results vector for entries in order to 
                // go forward for a results/diagnostic vector composition.
                if (unlockOperation)
                {
                    // Passes false for doNotBlockThread because this runs on the request thread,
                    // not inside a manager callback.
                    EndSetMonitoringMode(data, false);
                }
                #endregion
            }
            finally
            {
                #region Trace
                if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall)
                {
                    TraceBase<TraceServerModuleInfo>.InterfaceCall("<= ServerManager.BeginSetMonitoringMode");
                }
                #endregion
            }
        }

        /// <summary>
        /// Shared completion callback for data and event transactions opened by
        /// BeginSetMonitoringMode. The subscription converts the manager's status, the result is
        /// stored at the item's index, and the last completion calls EndSetMonitoringMode.
        /// </summary>
        private void OnSetMonitoringModeComplete(
            MonitoredItemOperationHandle operationHandle,
            object callbackData,
            StatusCode result,
            bool doNotBlockThread)
        {
            #region Trace
            if (TraceBase<TraceServerModuleInfo>.IncludeProgramFlow)
            {
                TraceBase<TraceServerModuleInfo>.ProgramFlow("=> ServerManager.OnSetMonitoringModeComplete");
            }
            #endregion

            try
            {
                // The callback state is the SetMonitoringModeAsyncRequestData passed when the
                // transaction was opened.
                SetMonitoringModeAsyncRequestData data = callbackData as SetMonitoringModeAsyncRequestData;

                bool unlockOperation = false;

                StatusCode addResult = data.Subscription.SetMonitoringModeComplete(
                    data.Context,
                    operationHandle,
                    result);

                lock (data)
                {
                    // Replaces the BadUnexpectedError placeholder for this item under the lock
                    // shared with Begin and other callbacks.
                    data.Results[operationHandle.Index] = addResult;
                    unlockOperation = data.OperationComplete() || unlockOperation;
                }

                #region Delayed response
                if (unlockOperation)
                {
                    // Only the completion whose OperationComplete returns true ends the request,
                    // passing through the manager's doNotBlockThread flag.
                    EndSetMonitoringMode(data, doNotBlockThread);
                }
                #endregion
            }
            catch (Exception exception)
            {
                #region Trace
                // The exception is traced and swallowed so it does not propagate into the manager
                // that invoked the callback.
                TraceBase<TraceServerModuleInfo>.Error(exception, "Unexpected error processing OnSetMonitoringModeComplete.");
                #endregion
            }
            finally
            {
                #region Trace
                if (TraceBase<TraceServerModuleInfo>.IncludeProgramFlow)
                {
                    TraceBase<TraceServerModuleInfo>.ProgramFlow("<= ServerManager.OnSetMonitoringModeComplete");
                }
                #endregion
            }
        }
        #endregion
    }
}
