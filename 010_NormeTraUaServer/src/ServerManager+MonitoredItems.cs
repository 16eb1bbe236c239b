/*
 * Handles the Publish and CreateMonitoredItems services and raises a notification when event
 * monitoring starts. BeginPublish raises the session's count of queued publish requests under the
 * session's DiagnosticsLock and passes the request to SubscriptionManager. If a response comes
 * back at once, the request is completed there; otherwise completion is left to EndPublish, which
 * lowers the count again. BeginCreateMonitoredItems sorts each item into a data path or an event
 * path, depending on whether its filter is an EventFilter, and opens one transaction per IO
 * manager or event manager. It then creates the items on the subscription and closes the
 * transactions. The completion callbacks and the synchronous error paths all write into one shared
 * CreateMonitoredItemsAsyncRequestData under a lock on that object, and whichever caller sees its
 * OperationComplete check succeed calls EndCreateMonitoredItems to build the response.
 */
namespace NormeTra.UaServer;

using System;
using System.Collections.Generic;
using System.Linq;
using NormeTra.UaBase;
using NormeTra.UaServer.Model;

// Methods for monitored item management
public partial class ServerManager : SessionServerBase, IServerMethods, IServerConfigurationMethods, ITraceObjectMethods
{
    // == Publish ========
    private void BeginPublish(RequestContext context)
    {
        // Trace.
        if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall)
        {
            // The entry trace is written only when interface-call tracing is enabled; the matching
            // exit trace is written in the finally block, so it appears even when the method
            // fails.
            TraceBase<TraceServerModuleInfo>.InterfaceCall("=> ServerManager.BeginPublish");
        }

        // Input.
        var incoming = context.Incoming;
        // This cast sits outside the try block, so a request that is not a PublishRequest throws
        // to the caller instead of being turned into an error response.
        var request = (PublishRequest)incoming.Request;
        // Session can be null, so every counter update below is guarded by a null check.
        var session = context.Session;

        // Every path out of this block either leaves the request queued or lowers the counter that
        // was raised just below, so the queued count stays balanced.
        try
        {
            if (session != null)
            {
                // The lock keeps concurrent publish requests on the same session from losing
                // updates to the shared diagnostics counter.
                lock (session.DiagnosticsLock)
                {
                    // increment current publish request count
                    session.SessionDiagnostics.SessionDiagnostics.CurrentPublishRequestsInQueue++;
                }
            }

            // A non-null response means the request was answered at once and is completed here. A
            // null response leaves the counter raised and the request outstanding for EndPublish.
            var response = SubscriptionManager.Publish(context, request.SubscriptionAcknowledgements, incoming);

            // Only an immediate response is completed here, with doNotBlockThread false because
            // this call runs on the request's own thread.
            if (response != null)
            {
                // Same null guard as the increment.
                if (session != null)
                {
                    // This decrement undoes the increment above for the immediately answered case.
                    lock (session.DiagnosticsLock)
                    {
                        // decrement current publish request count
                        session.SessionDiagnostics.SessionDiagnostics
                            .CurrentPublishRequestsInQueue--;
                    }
                }

                // call this method to complete the operation.
                OnAsyncRequestComplete(context, incoming, false);
            }
        }
        catch (Exception e)
        {
            // A failure in Publish also undoes the earlier increment before the error is reported.
            if (session != null)
            {
                // The same lock as the increment, so the decrement cannot interleave with another
                // request's counter update.
                lock (session.DiagnosticsLock)
                {
                    // decrement current publish request count
                    session.SessionDiagnostics.SessionDiagnostics.CurrentPublishRequestsInQueue--;
                }
            }

            // return the error.
            OnAsyncRequestError(context, incoming, false, e);
        }
        finally
        {
            // Trace.
            if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall)
            {
                // Trace.
                TraceBase<TraceServerModuleInfo>.InterfaceCall("<= ServerManager.BeginPublish");
            }
        }
    }

    // This method completes an asynchronous publish request. 
    // This method must be called by the subscription manager after all data has been collected.
    public void EndPublish(RequestContext context, IEndpointIncomingRequest incoming,
        StatusCode error, object callbackData, bool doNotBlockThread)
    {
        // Trace.
        if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall)
        {
            // The entry trace is guarded by the same flag as the exit trace in the finally block.
            TraceBase<TraceServerModuleInfo>.InterfaceCall("=> Server.EndPublish");
        }

        // Session can be null here as well, and each counter update is guarded.
        var session = context.Session;

        // Any exception from CompletePublish lowers the queued count and is reported through
        // OnAsyncRequestError with the caller's doNotBlockThread.
        try
        {
            // the request has been cancelled by the client.
            if (context.OperationStatus == StatusCodes.BadRequestCancelledByClient)
            {
                // A request cancelled by the client gets no response; only the exit trace in the
                // finally block runs.
                return;
            }

            // Let SubscriptionManager collect results.
            // This usually returns a completed response, but also cares about the case when the call returns 
            // the PublishRequest to the queue (e.g. because of missing acknowledgements).
            var response = SubscriptionManager.CompletePublish(context, incoming, error, callbackData);

            // call this method to complete the operation.
            if (response != null)
            {
                // The request has now left the queue, so the count raised in BeginPublish is
                // lowered.
                if (session != null)
                {
                    // Guarded by DiagnosticsLock, like every other change to this counter.
                    lock (session.DiagnosticsLock)
                    {
                        // decrement current publish request count
                        session.SessionDiagnostics.SessionDiagnostics.CurrentPublishRequestsInQueue--;
                    }
                }

                // Unlike BeginPublish, this passes the caller's doNotBlockThread through, because
                // EndPublish may be called from a thread that must not block.
                OnAsyncRequestComplete(context, incoming, doNotBlockThread);
            }
        }
        catch (Exception e)
        {
            // The counter is lowered on failure as well, matching the success path.
            if (session != null)
            {
                // The same lock as the other counter updates.
                lock (session.DiagnosticsLock)
                {
                    // decrement current publish request count
                    session.SessionDiagnostics.SessionDiagnostics.CurrentPublishRequestsInQueue--;
                }
            }

            // complete the operation with an error.
            OnAsyncRequestError(context, incoming, doNotBlockThread, e);
        }
        finally
        {
            // Trace.
            if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall)
            {
                // Trace.
                TraceBase<TraceServerModuleInfo>.InterfaceCall("<= ServerManager.EndPublish");
            }
        }
    }
    // == CreateMonitoredItems ========

    // This method handles the create monitored item service.
    private void BeginCreateMonitoredItems(RequestContext context)
    {
        // Trace.
        if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall)
        {
            // The entry trace is guarded by IncludeInterfaceCall, like the exit trace.
            TraceBase<TraceServerModuleInfo>.InterfaceCall("=> ServerManager.BeginCreateMonitoredItems");
        }

        // This try has no catch. The StatusExceptions thrown by the validation below, and any
        // other exception, propagate to the caller of this method rather than becoming an async
        // error response.
        try
        {
            // Input.
            // Incoming.
            var incoming = context.Incoming;
            // The cast assumes the dispatcher sent a CreateMonitoredItemsRequest; any other
            // request type throws here.
            var request = (CreateMonitoredItemsRequest)incoming.Request;

            // Check for objects that won't be processed
            StatusCode status;

            // Check that the request contains a non-empty element list.
            if (request.ItemsToCreate == null || request.ItemsToCreate.Count == 0)
            {
                // A null or empty list fails the whole request before any handle or transaction is
                // created.
                throw new StatusException(StatusCodes.BadNothingToDo);
            }

            // Check the timestamp type.
            if (request.TimestampsToReturn < TimestampsToReturn.Source ||
                request.TimestampsToReturn > TimestampsToReturn.Neither)
            {
                // Range check on the enum: only Source, Server, Both and Neither pass, so any
                // value below Source or above Neither fails the whole request.
                throw new StatusException(StatusCodes.BadTimestampsToReturnInvalid);
            }

            // Check max monitored items per call.
            if (request.ItemsToCreate.Count > m_sessionLimits.MaxMonitoredItemsPerCall)
            {
                // The session limit applies to the whole call. For example, with a limit of 1000,
                // a request with 1001 items is rejected outright and none of its items are
                // processed.
                throw new StatusException(StatusCodes.BadTooManyOperations);
            }

            // Trace.
            if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall)
            {
                // Trace.
                TraceBase<TraceServerModuleInfo>.InterfaceCall("SubscriptionId={0}", request.SubscriptionId);
                // These traces build their lists only when interface tracing is on, so the LINQ
                // cost is paid only then.
                TraceBase<TraceServerModuleInfo>.InterfaceCall("ItemsToCreate.Count={0}", request.ItemsToCreate.Count);
                // Repeated node ids are collapsed by Distinct, so the trace shows each monitored
                // node once.
                TraceBase<TraceServerModuleInfo>.InterfaceCall("NodeIds={0}",
                    new Variant(new List<NodeId>(request.ItemsToCreate
                        .Select(i => i.ItemToMonitor.NodeId).Distinct())));
            }

            // Create the result object.
            var results = new MonitoredItemCreateResultCollection(request.ItemsToCreate.Count);

            // Find nodes and get node handles.
            var nodeHandles = new List<NodeAttributeOperationHandle>(request.ItemsToCreate.Count);
            // Event items go into this list, separate from the data items in nodeHandles, because
            // they are created and finished through different managers.
            var notifierHandles = new List<NotifierOperationHandle>();
            // One transaction per IIOManager. For example, items 0 and 2 on manager A and item 1
            // on manager B give two transactions: A's is begun at item 0 and reused at item 2.
            var transactions = new Dictionary<IIOManager, TransactionHandle>();
            // The same per-manager grouping for IEventManager transactions used by event items.
            var transactions2 = new Dictionary<IEventManager, TransactionHandle>();

            // Get Subscription.
            var subscription = SubscriptionManager.GetSubscription(context, request.SubscriptionId, true);

            // Create data object.
            var data = new CreateMonitoredItemsAsyncRequestData
            {
                Context = context,
                Incoming = incoming,
                Request = request,
                Subscription = subscription,
                Results = results,
                OperationCount = request.ItemsToCreate.Count
            };

            // Records that the shared data reported completion during this synchronous pass, so
            // that EndCreateMonitoredItems is called once, after all transactions are finished,
            // rather than in the middle of the loop.
            var operationComplete = false;

            // Create Monitored items.
            for (var ii = 0; ii < request.ItemsToCreate.Count; ii++)
            {
                // Only an EventFilter selects the event path. A missing filter, or a filter body
                // of any other type, leaves filter null and takes the data path.
                EventFilter filter = null;
                // The filter body is read only when the extension object is not null.
                if (!ExtensionObject.IsNull(request.ItemsToCreate[ii].RequestedParameters.Filter))
                {
                    // The as cast yields null for a body that is not an EventFilter, which sends
                    // the item to the data path.
                    filter = request.ItemsToCreate[ii].RequestedParameters.Filter.Body
                        as EventFilter;
                }

                // Assume DataChange Monitored Item, if there is no filter.
                if (filter == null)
                {
                    // Find object.
                    NodeAttributeHandle handle = null;
                    // Resolves the node id and attribute id to a handle that carries the IOManager
                    // responsible for the node.
                    status = RootNodeManager.GetNodeHandle(
                        context,
                        request.ItemsToCreate[ii].ItemToMonitor.NodeId,
                        request.ItemsToCreate[ii].ItemToMonitor.AttributeId,
                        out handle);

                    // Report error.
                    if (StatusCode.IsBad(status))
                    {
                        // The data object is the shared lock because completion callbacks from
                        // already started transactions may write results and check completion on
                        // other threads.
                        lock (data)
                        {
                            // Each loop pass adds exactly one entry, either this error or the null
                            // placeholder at the end, so results[ii] always belongs to
                            // ItemsToCreate[ii].
                            results.Add(new MonitoredItemCreateResult { StatusCode = status });

                            // An item that fails here counts as done, so the shared data may
                            // report completion from this path too.
                            if (data.OperationComplete())
                            {
                                operationComplete = true;
                            }
                        }

                        // Skipping the rest of the pass avoids a second entry for this item.
                        continue;
                    }

                    // Find transaction.
                    TransactionHandle transaction = null;

                    // A transaction is begun only on the first item seen for a manager. Its size
                    // argument is the total item count of the request, not the number of items for
                    // that manager.
                    if (!transactions.TryGetValue(handle.IOManager, out transaction))
                    {
                        // Start transaction handle.
                        status = handle.IOManager.BeginDataTransaction(
                            context,
                            (uint)request.ItemsToCreate.Count,
                            0,
                            request.TimestampsToReturn,
                            TransactionType.CreateMonitoredItems,
                            OnCreateDataMonitoredItemComplete,
                            data,
                            out transaction);

                        // Report error.
                        if (StatusCode.IsBad(status))
                        {
                            // Because nothing is stored when BeginDataTransaction fails, a later
                            // item for the same manager will try to begin a transaction again.
                            lock (data)
                            {
                                // Only the current item receives the transaction error.
                                results.Add(new MonitoredItemCreateResult { StatusCode = status });

                                // Same completion check as the other error paths.
                                if (data.OperationComplete())
                                {
                                    operationComplete = true;
                                }
                            }

                            // Skips the placeholder so the item keeps its single error entry.
                            continue;
                        }

                        // Save transaction
                        transactions.Add(handle.IOManager, transaction);
                    }

                    // Save node information.
                    nodeHandles.Add(new NodeAttributeOperationHandle(handle)
                    {
                        Index = ii,
                        Transaction = transaction
                    });
                }
                else
                {
                    // Find object.
                    NotifierHandle handle = null;
                    // Event items are resolved by NodeId alone; the requested attribute id is not
                    // passed.
                    status = RootNodeManager.GetNotifierHandle(
                        context,
                        request.ItemsToCreate[ii].ItemToMonitor.NodeId,
                        out handle);

                    // Report error.
                    if (StatusCode.IsBad(status))
                    {
                        // Same locked error recording as on the data path.
                        lock (data)
                        {
                            // The error takes this item's slot, keeping the index alignment.
                            results.Add(new MonitoredItemCreateResult { StatusCode = status });

                            // A failed item counts toward completion.
                            if (data.OperationComplete())
                            {
                                operationComplete = true;
                            }
                        }

                        // Skips the placeholder for this item.
                        continue;
                    }

                    // Find transaction.
                    TransactionHandle transaction = null;
                    // One event transaction per IEventManager, begun on the first item for that
                    // manager and reused afterwards.
                    if (!transactions2.TryGetValue(handle.EventManager, out transaction))
                    {
                        // Start transaction handle.
                        status = handle.EventManager.BeginEventTransaction(
                            context,
                            (uint)request.ItemsToCreate.Count,
                            TransactionType.CreateMonitoredItems,
                            OnCreateEventMonitoredItemComplete,
                            data,
                            out transaction);

                        // Report error.
                        if (StatusCode.IsBad(status))
                        {
                            // As on the data path, a failed begin stores no transaction, so later
                            // items for this manager try again.
                            lock (data)
                            {
                                // Records the transaction error for this item only.
                                results.Add(new MonitoredItemCreateResult { StatusCode = status });

                                // Same completion check as the other error paths.
                                if (data.OperationComplete())
                                {
                                    operationComplete = true;
                                }
                            }

                            // Skips the placeholder for this item.
                            continue;
                        }

                        // Save transaction
                        transactions2.Add(handle.EventManager, transaction);
                    }

                    // Save node information.
                    notifierHandles.Add(new NotifierOperationHandle(handle)
                    {
                        Index = ii,
                        Transaction = transaction
                    });
                }


                // Save placeholder on results.
                results.Add(null);
            }

            // Create monitored read transactions
            if (nodeHandles.Count > 0)
            {
                // Process resolved nodes.
                for (var ii = 0; ii < nodeHandles.Count; ii++)
                {
                    // Only items that resolved and were attached to a transaction are processed in
                    // this second pass; each handle's Index points back to its request slot.
                    var handle = nodeHandles[ii];

                    // Perform operation.
                    status = subscription.CreateDataMonitoredItem(
                        context,
                        request.TimestampsToReturn,
                        handle,
                        Utils.IncrementIdentifier(ref m_nextId),
                        request.ItemsToCreate[handle.Index]);

                    // On success the null placeholder is left in place, to be filled later by
                    // OnCreateDataMonitoredItemComplete.
                    if (StatusCode.IsBad(status))
                    {
                        lock (data)
                        {
                            // A failure overwrites the placeholder at the item's original index.
                            results[handle.Index] = new MonitoredItemCreateResult { StatusCode = status };

                            // This is checked under the same lock as the callbacks, so only one
                            // caller can see completion.
                            if (data.OperationComplete())
                            {
                                // The flag is acted on only after both passes and all transactions
                                // are finished.
                                operationComplete = true;
                            }
                        }
                    }
                }
            }

            // End transactions.
            foreach (var entry in transactions)
            {
                // Each data transaction is closed only after all of its items have been added to
                // the subscription; per-item results return through the callback given to
                // BeginDataTransaction.
                entry.Key.FinishDataTransaction(entry.Value);
            }

            // Create event monitored read transactions
            if (notifierHandles.Count > 0)
            {
                // Process resolved nodes.
                for (var ii = 0; ii < notifierHandles.Count; ii++)
                {
                    // The same second pass as for data items, for resolved event items.
                    var handle = notifierHandles[ii];

                    // Perform operation.
                    status = subscription.CreateEventMonitoredItem(
                        context,
                        handle,
                        Utils.IncrementIdentifier(ref m_nextId),
                        request.ItemsToCreate[handle.Index]);

                    // On success the placeholder stays null until
                    // OnCreateEventMonitoredItemComplete fills it.
                    if (StatusCode.IsBad(status))
                    {
                        lock (data)
                        {
                            // The error overwrites this item's placeholder.
                            results[handle.Index] = new MonitoredItemCreateResult { StatusCode = status };

                            if (data.OperationComplete())
                            {
                                // Deferred, like the data path.
                                operationComplete = true;
                            }
                        }
                    }
                }
            }

            // End transactions.
            foreach (var entry in transactions2)
            {
                // Event transactions are closed after all event items are created.
                entry.Key.FinishEventTransaction(entry.Value);
            }

            // Mark the operation complete.
            if (operationComplete)
            {
                // Called here only if completion was reached during this synchronous pass, always
                // with doNotBlockThread false; otherwise it is left to the completion callbacks.
                EndCreateMonitoredItems(data, false);
            }
        }
        finally
        {
            // Trace.
            if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall)
            {
                // Trace.
                TraceBase<TraceServerModuleInfo>.InterfaceCall("<= ServerManager.BeginCreateMonitoredItems");
            }
        }
    }

    // This method handles the asynchronous completion of a create monitored item request
    // for a data monitored item.
    private void OnCreateDataMonitoredItemComplete(
        NodeAttributeOperationHandle nodeHandle,
        object callbackData,
        MonitoredItemHandle itemHandle,
        DataMonitoringResult result,
        bool doNotBlockThread)
    {
        // Trace.
        if (TraceBase<TraceServerModuleInfo>.IncludeProgramFlow)
        {
            // Uses program-flow tracing rather than interface-call tracing.
            TraceBase<TraceServerModuleInfo>.ProgramFlow("=> ServerManager.OnCreateDataMonitoredItemComplete");
        }

        // Exceptions here are only traced and never turned into an error response for the request.
        try
        {
            // Save answer in Data.
            var data = callbackData as CreateMonitoredItemsAsyncRequestData;

            // Set under the lock so that EndCreateMonitoredItems is called outside it, and only
            // once.
            var operationComplete = false;

            // Create monitored item using subscription in data.
            var itemResult = data.Subscription.CreateDataMonitoredItemComplete(
                data.Context,
                itemHandle,
                result);

            // Serializes this write and the completion check with the other callbacks and with
            // BeginCreateMonitoredItems.
            lock (data)
            {
                // Fill in result of operation.
                data.Results[nodeHandle.Index] = itemResult;

                // Only the caller that sees completion finishes the request.
                if (data.OperationComplete())
                {
                    operationComplete = true;
                }
            }

            // Mark the operation complete.
            if (operationComplete)
            {
                // Passes on the doNotBlockThread value supplied by the IO manager.
                EndCreateMonitoredItems(data, doNotBlockThread);
            }
        }
        catch (Exception e)
        {
            // Unexpected error completing async IO.
            TraceBase<TraceServerModuleInfo>.Error(e, "Unexpected error processing OnCreateDataMonitoredItemComplete.");
        }
        finally
        {
            // Trace.
            if (TraceBase<TraceServerModuleInfo>.IncludeProgramFlow)
            {
                TraceBase<TraceServerModuleInfo>.ProgramFlow("<= ServerManager.OnCreateDataMonitoredItemComplete");
            }
        }
    }

    // This method handles the asynchronous completion of a create monitored item request.
    private void OnCreateEventMonitoredItemComplete(
        NotifierOperationHandle nodeHandle,
        object callbackData,
        MonitoredItemHandle itemHandle,
        EventMonitoringResult result,
        bool doNotBlockThread)
    {
        // Trace.
        if (TraceBase<TraceServerModuleInfo>.IncludeProgramFlow)
        {
            // Program-flow trace, as in the data callback.
            TraceBase<TraceServerModuleInfo>.ProgramFlow("=> ServerManager.OnCreateEventMonitoredItemComplete");
        }

        // As in the data callback, exceptions are traced and not reported to the client.
        try
        {
            // Save answer in Data.
            var data = callbackData as CreateMonitoredItemsAsyncRequestData;

            // Decides under the lock whether this callback ends the request.
            var operationComplete = false;

            // Create monitored item using subscription in data.
            var itemResult = data.Subscription.CreateEventMonitoredItemComplete(
                data.Context,
                itemHandle,
                result);

            // The same lock as every other writer to the shared results.
            lock (data)
            {
                // Fill in result of operation.
                data.Results[nodeHandle.Index] = itemResult;

                // Only one caller can see completion.
                if (data.OperationComplete())
                {
                    operationComplete = true;
                }
            }

            // Mark the operation complete.
            if (operationComplete)
            {
                // Finishes the request with the event manager's doNotBlockThread value.
                EndCreateMonitoredItems(data, doNotBlockThread);
            }
        }
        catch (Exception e)
        {
            // Unexpected error completing async IO.
            TraceBase<TraceServerModuleInfo>.Error(e, "Unexpected error processing OnCreateEventMonitoredItemComplete.");
        }
        finally
        {
            // Trace.
            if (TraceBase<TraceServerModuleInfo>.IncludeProgramFlow)
            {
                // Exit trace, written even after an exception.
                TraceBase<TraceServerModuleInfo>.ProgramFlow("<= ServerManager.OnCreateEventMonitoredItemComplete");
            }
        }
    }

    // This method completes a create monitored item request.
    private void EndCreateMonitoredItems(CreateMonitoredItemsAsyncRequestData data, bool doNotBlockThread)
    {
        // Trace.
        if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall)
        {
            // The entry trace is guarded by IncludeInterfaceCall.
            TraceBase<TraceServerModuleInfo>.InterfaceCall("=> ServerManager.EndCreateMonitoredItems");
        }

        // Any exception while building the response is sent to the client through
        // OnAsyncRequestError.
        try
        {
            // Trace.
            if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall)
            {
                // Trace.
                TraceBase<TraceServerModuleInfo>.InterfaceCall("CreateMonitoredItemsResults={0}",
                    new Variant(new List<StatusCode>(data.Results.Select(i => i.StatusCode))));

                // The result traces are written only when interface tracing is on.
                TraceBase<TraceServerModuleInfo>.InterfaceCall("MonitoredItemIds={0}",
                    new Variant(new List<uint>(data.Results.Select(i => i.MonitoredItemId))));
            }

            // don't respond when the request has been cancelled by the client
            if (data.Context.OperationStatus == StatusCodes.BadRequestCancelledByClient)
            {
                // A cancelled request gets no response.
                return;
            }

            // Check if there are any read errors.
            var hasDiagnostics = false;

            // Replaces any slot still holding a null placeholder with BadTimeout. For example,
            // results of [Good, null, Good] become [Good, BadTimeout, Good].
            for (var ii = 0; ii < data.Results.Count; ii++)
            {
                // Check for errors accessing object.
                if (data.Results[ii] == null)
                {
                    // A slot still empty at this point has had no result recorded for it.
                    data.Results[ii] = new MonitoredItemCreateResult { StatusCode = StatusCodes.BadTimeout };
                }

                // Check for diagnostics.
                if (data.Results[ii].StatusCode.Diagnostics != null)
                {
                    // signal that there are diagnostics to return.
                    hasDiagnostics = true;
                }
            }

            // Check if there are any read errors.
            if (hasDiagnostics)
            {
                // Diagnostic infos are built only if at least one status carries diagnostics;
                // otherwise the response uses data.DiagnosticInfos as it already was.
                data.DiagnosticInfos = CreateDiagnostics(
                    data.Context,
                    data.Results
                        .Select(c => c.StatusCode));
            }

            // Create Response.
            var response = new CreateMonitoredItemsResponse
            {
                Results = data.Results,
                DiagnosticInfos = data.DiagnosticInfos
            };

            // fill in async request data.
            data.Incoming.Response = response;

            // Signal event method call completed.
            OnAsyncRequestComplete(data.Context, data.Incoming, doNotBlockThread);
        }
        catch (Exception e)
        {
            // Signal event response error.
            OnAsyncRequestError(data.Context, data.Incoming, doNotBlockThread, e);
        }
        finally
        {
            // Trace.
            if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall)
            {
                // Trace.
                TraceBase<TraceServerModuleInfo>.InterfaceCall("<= ServerManager.EndCreateMonitoredItems");
            }
        }
    }
    // This method is called when event monitoring is started.
    // This method can be overriden by a derived class to monitor the event monitoring state.
    // Note: this method blocks the asynchronous processing of the outstanding request
    // to start an event monitoring.
    public virtual void StartEventMonitoring(EventMonitoringResult result,
        uint monitoredItemId,
        MonitoredItemCreateRequest settings)
    {
        // Copying the event delegate to a local keeps the null check and the call on the same
        // delegate, even if a handler is removed on another thread in between.
        var handler = EventMonitoringStarted;
        // With no subscribers, nothing is traced or raised.
        if (handler != null)
        {
            // Trace.
            if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall)
            {
                // Trace.
                TraceBase<TraceServerModuleInfo>.InterfaceCall(
                    "=> ServerManager.EventMonitoringStarted(NodeId={0}, MonitoredItemId={1}, StatusCode={2})",
                    settings.ItemToMonitor, monitoredItemId, result.StatusCode);
            }

            // Invoke listeners ...
            handler(
                this,
                new CreateEventMonitoredItemEventArgs
                {
                    MonitoredItemId = monitoredItemId,
                    Request = settings,
                    Result = result
                });

            // Trace.
            if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall)
            {
                // Trace.
                TraceBase<TraceServerModuleInfo>.InterfaceCall("<= ServerManager.EventMonitoringStarted");
            }
        }
    }
}
