/*
 * Completes SetMonitoringMode and DeleteMonitoredItems requests, handles SetTriggering and
 * AddNodes, and raises events for derived classes when event monitoring changes.
 * DeleteMonitoredItems has two halves. BeginDeleteMonitoredItems validates the request, opens one
 * transaction per IO manager or event manager, hands each item to the subscription and then
 * finishes the transactions. OnDeleteMonitoredItemsComplete receives the per-item outcomes. Both
 * halves share one DeleteMonitoredItemsAsyncRequestData and write into its Results by request
 * index under a lock on it, and whichever of them sees OperationComplete report true calls
 * EndDeleteMonitoredItems to send the response. SetTriggering and AddNodes answer synchronously
 * through OnAsyncRequestComplete.
 */
#region Using Directives

using System;
using System.Collections.Generic;
using System.Linq;

using NormeTra.UaBase;
using NormeTra.UaServer.Model;

#endregion

namespace NormeTra.UaServer
{
    /// <summary>
    /// Manages sessions created by clients.
    /// </summary>
    public partial class ServerManager : SessionServerBase, IServerMethods, IServerConfigurationMethods, ITraceObjectMethods
    {
        #region SetMonitoringMode

        /// <summary>
        /// Turns the collected results into a SetMonitoringModeResponse and passes it on through
        /// OnAsyncRequestComplete. doNotBlockThread is passed unchanged to that call, or to
        /// OnAsyncRequestError when building or sending the response throws.
        /// </summary>
        private void EndSetMonitoringMode(SetMonitoringModeAsyncRequestData data, bool doNotBlockThread)
        {
            #region Include in Code Guide

            if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall)
            {
                TraceBase<TraceServerModuleInfo>.InterfaceCall("=> ServerManager.EndSetMonitoringMode");
            }
            try
            {
                if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall)
                {
                    TraceBase<TraceServerModuleInfo>.InterfaceCall("SetMonitoringModeResults={0}", new Variant(data.Results));
                }
            #endregion
                // A request the client cancelled gets no response from here. Returning inside the
                // try skips both OnAsyncRequestComplete and OnAsyncRequestError, while the finally
                // still traces the exit.
                if (data.Context.OperationStatus == StatusCodes.BadRequestCancelledByClient)
                {
                    return;
                }

                // need to update diagnostics to include new string table.
                bool hasError = false;

                // Scans every result; any code other than Good sets hasError, which is the first
                // of the two conditions for building diagnostics.
                for (int ii = 0; ii < data.Results.Count; ii++)
                {
                    // check the result value.
                    StatusCode result = data.Results[ii];

                    if (data.Results[ii] != StatusCodes.Good)
                    {
                        hasError = true;
                    }
                }

                // update diagnostics.
                if (hasError && (data.Context.DiagnosticsMasks & DiagnosticsMasks.OperationAll) != 0)
                {
                    // Diagnostics are built only when an error exists and the client's
                    // DiagnosticsMasks set any bit of OperationAll; otherwise DiagnosticInfos is
                    // left as it already was on data.
                    data.DiagnosticInfos = new DiagnosticInfoCollection();

                    for (int ii = 0; ii < data.Results.Count; ii++)
                    {
                        // One entry is added per result so DiagnosticInfos stays index-aligned
                        // with Results, and Good results keep null; for example, Results [Good, a
                        // bad code] yields [null, diagnostics for the second].
                        data.DiagnosticInfos.Add(null);

                        if (data.Results[ii] != StatusCodes.Good)
                        {
                            data.DiagnosticInfos[ii] = CreateDiagnostics(data.Context, data.Results[ii]);
                        }
                    }
                }

                // build response.
                SetMonitoringModeResponse response = new SetMonitoringModeResponse
                {
                    Results = data.Results,
                    DiagnosticInfos = data.DiagnosticInfos
                };

                // OnAsyncRequestComplete receives only the context, the incoming request and the
                // flag, so the response reaches it through Incoming.
                data.Incoming.Response = response;

                // call OnAsyncRequestComplete.
                OnAsyncRequestComplete(data.Context, data.Incoming, doNotBlockThread);
            }
            catch (Exception e)
            {
                // Any exception while building or sending the response goes to OnAsyncRequestError
                // with the same context, incoming request and flag instead of propagating.
                OnAsyncRequestError(data.Context, data.Incoming, doNotBlockThread, e);
            }
            #region Include in Code Guide

            finally
            {
                if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall)
                {
                    TraceBase<TraceServerModuleInfo>.InterfaceCall("<= ServerManager.EndSetMonitoringMode");
                }
            }
            #endregion
        }

        /// <summary>
        /// Called by derived classes to set the monitoring mode of an event monitored item.
        /// </summary>
        public virtual void SetEventMonitoringMode(StatusCode result, MonitoredItemOperationHandle itemHandle)
        {
            // The delegate is read into a local once, so the null check and the call use the same
            // snapshot even if handlers are removed in between. With no subscribers nothing is
            // raised or traced.
            System.EventHandler<SetEventMonitoringModeEventArgs> handler = EventMonitoringModeSet;

            if (handler != null)
            {
                #region Include in Code Guide

                if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall)
                {
                    TraceBase<TraceServerModuleInfo>.InterfaceCall("=> ServerManager.EventMonitoringModeSet(NodeId={0}, MonitoredItemId={1}, StatusCode={2})", itemHandle.NodeId, itemHandle.MonitoredItemId, result);
                }
                #endregion
                // Subscribers run synchronously on the caller's thread and receive result and
                // itemHandle unchanged in the event args.
                handler(this, new SetEventMonitoringModeEventArgs() { ItemHandle = itemHandle, StatusCode = result });
                #region Include in Code Guide

                if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall)
                {
                    TraceBase<TraceServerModuleInfo>.InterfaceCall("<= ServerManager.EventMonitoringModeSet");
                }
                #endregion
            }
        }

        #endregion

        #region DeleteMonitoredItems

        /// <summary>
        /// First half of DeleteMonitoredItems. Exceptions here, including the validation
        /// StatusExceptions, are not caught, only traced on exit, so they propagate to the caller;
        /// item-level problems become per-index status codes instead.
        /// </summary>
        private void BeginDeleteMonitoredItems(RequestContext context)
        {
            #region Include in Code Guide

            if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall)
            {
                TraceBase<TraceServerModuleInfo>.InterfaceCall("=> ServerManager.BeginDeleteMonitoredItems");
            }
            try
            {
                #endregion
                // validate request.
                IEndpointIncomingRequest incoming = context.Incoming;
                DeleteMonitoredItemsRequest request = (DeleteMonitoredItemsRequest)incoming.Request;

                if (request.MonitoredItemIds == null || request.MonitoredItemIds.Count == 0)
                {
                    throw new StatusException(StatusCodes.BadNothingToDo);
                }

                // A list longer than the session's MaxMonitoredItemsPerCall fails the whole
                // request before any item is touched; with a limit of 1000, for example, 1001 ids
                // throw BadTooManyOperations.
                if (request.MonitoredItemIds.Count > m_sessionLimits.MaxMonitoredItemsPerCall)
                {
                    throw new StatusException(StatusCodes.BadTooManyOperations);
                }

                #region Include in Code Guide

                if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall)
                {
                    TraceBase<TraceServerModuleInfo>.InterfaceCall("SubscriptionId={0}", request.SubscriptionId);
                    TraceBase<TraceServerModuleInfo>.InterfaceCall("MonitoredItemIds={0}", new Variant(request.MonitoredItemIds));
                }
                #endregion

                // The argument is capacity only: the collection starts empty and gets exactly one
                // entry per requested id, in request order, so the entry for id ii is Results[ii].
                StatusCodeCollection results = new StatusCodeCollection(request.MonitoredItemIds.Count);

                // gather the handles for the monitored items to remove.
                List<MonitoredItemOperationHandle> operations = new List<MonitoredItemOperationHandle>(request.MonitoredItemIds.Count);

                // create a transaction object if necessary to group multiple operations together.
                Dictionary<IIOManager, TransactionHandle> dataTransactions = new Dictionary<IIOManager, TransactionHandle>();
                // Keyed by manager, so all items served by the same IO or event manager share one
                // transaction; a manager's transaction is opened on its first item and finished
                // after the loop.
                Dictionary<IEventManager, TransactionHandle> eventTransactions = new Dictionary<IEventManager, TransactionHandle>();

                // The subscription is also stored on data so the completion callback can reach it.
                Subscription subscription = SubscriptionManager.GetSubscription(context, request.SubscriptionId, true);

                // data needed for asynchronous operation
                DeleteMonitoredItemsAsyncRequestData data = new DeleteMonitoredItemsAsyncRequestData()
                {
                    Context = context,
                    Incoming = incoming,
                    Request = request,
                    Subscription = subscription,
                    Results = results,
                    OperationCount = request.MonitoredItemIds.Count
                };

                // Set when a synchronous path sees OperationComplete report true. Only then does
                // this method call EndDeleteMonitoredItems itself; otherwise the manager callbacks
                // finish the request.
                bool complete = false;

                // process each item.
                for (int ii = 0; ii < request.MonitoredItemIds.Count; ii++)
                {
                    // find the item being modified.
                    MonitoredItemHandle item = subscription.GetMonitoredItem(request.MonitoredItemIds[ii]);

                    // An unknown id gets BadMonitoredItemIdInvalid in its slot and is counted as
                    // settled at once, without any manager or transaction.
                    if (item == null)
                    {
                        // Results and the completion count are shared with
                        // OnDeleteMonitoredItemsComplete, which may run on another thread once a
                        // transaction exists. For that reason each update that calls
                        // OperationComplete happens under lock(data).
                        lock (data)
                        {
                            data.Results.Add(StatusCodes.BadMonitoredItemIdInvalid);

                            if (data.OperationComplete())
                            {
                                complete = true;
                            }
                        }

                        continue;
                    }

                    // get manager and transaction.
                    if (item.ItemType == MonitoredItemType.Data)
                    {
                        TransactionHandle transaction = null;

                        // get transaction handle or create a new one.
                        if (!dataTransactions.TryGetValue(item.IOManager, out transaction))
                        {
                            // The transaction is sized for the whole request rather than this
                            // manager's share. It registers OnDeleteMonitoredItemsComplete with
                            // data as callback state, and that is how per-item outcomes come back.
                            StatusCode error = item.IOManager.BeginDataTransaction(
                                context,
                                (uint)request.MonitoredItemIds.Count,
                                 0,
                                TimestampsToReturn.Neither,
                                TransactionType.DeleteMonitoredItems,
                                OnDeleteMonitoredItemsComplete,
                                data,
                                out transaction);

                            // If opening fails, only this item gets the error. The manager is not
                            // added to the dictionary, so a later item for the same manager calls
                            // BeginDataTransaction again.
                            if (StatusCode.IsBad(error))
                            {
                                lock (data)
                                {
                                    // create an error result.
                                    data.Results.Add(error);

                                    if (data.OperationComplete())
                                    {
                                        complete = true;
                                    }
                                }

                                continue;
                            }

                            dataTransactions.Add(item.IOManager, transaction);
                        }

                        // Index records the request position so a later outcome can overwrite
                        // Results[ii].
                        operations.Add(new MonitoredItemOperationHandle(item) { Index = ii, Transaction = transaction });
                    }
                    // get manager and transaction.
                    else
                    {
                        TransactionHandle transaction = null;

                        // get transaction handle or create a new one.
                        if (!eventTransactions.TryGetValue(item.EventManager, out transaction))
                        {
                            // Event items follow the same pattern through BeginEventTransaction,
                            // which takes no sampling or timestamp arguments.
                            StatusCode error = item.EventManager.BeginEventTransaction(
                                context,
                                (uint)request.MonitoredItemIds.Count,
                                TransactionType.DeleteMonitoredItems,
                                OnDeleteMonitoredItemsComplete,
                                data,
                                out transaction);

                            // As for data items, a failed open marks only this item and leaves the
                            // manager to be retried by its next item.
                            if (StatusCode.IsBad(error))
                            {
                                lock (data)
                                {
                                    // create an error result.
                                    data.Results.Add(error);

                                    if (data.OperationComplete())
                                    {
                                        complete = true;
                                    }
                                }

                                continue;
                            }

                            eventTransactions.Add(item.EventManager, transaction);
                        }

                        // After an operation is queued, the BadTimeout added below reserves slot
                        // ii. It is replaced when DeleteMonitoredItem fails or the callback
                        // reports, and adding it does not count the item as settled.
                        operations.Add(new MonitoredItemOperationHandle(item) { Index = ii, Transaction = transaction });
                    }

                    // put in a placeholder for the result.
                    data.Results.Add((StatusCode)StatusCodes.BadTimeout);
                }

                // perform operation.
                if (operations.Count > 0)
                {
                    // For example, ids [5, 9, 7] where 9 is unknown give Results [BadTimeout,
                    // BadMonitoredItemIdInvalid, BadTimeout] and operations with Index 0 and 2;
                    // only those two reach the subscription here.
                    for (int ii = 0; ii < operations.Count; ii++)
                    {
                        MonitoredItemOperationHandle operationHandle = operations[ii];

                        StatusCode error = subscription.DeleteMonitoredItem(context, operationHandle);

                        // A bad status settles the item at once and overwrites its placeholder; a
                        // good status leaves the slot pending for the transaction callback.
                        if (StatusCode.IsBad(error))
                        {
                            lock (data)
                            {
                                data.Results[operationHandle.Index] = error;

                                if (data.OperationComplete())
                                {
                                    complete = true;
                                }
                            }
                        }
                    }
                }

                // complete transactions
                foreach (KeyValuePair<IIOManager, TransactionHandle> entry in dataTransactions)
                {
                    // Transactions are finished only after every item has been handed to the
                    // subscription, so each manager gets its whole batch inside one transaction.
                    entry.Key.FinishDataTransaction(entry.Value);
                }

                foreach (KeyValuePair<IEventManager, TransactionHandle> entry in eventTransactions)
                {
                    entry.Key.FinishEventTransaction(entry.Value);
                }

                // When the synchronous paths settled the request, the response is sent from here
                // with doNotBlockThread false. A request whose ids are all unknown, for example,
                // never opens a transaction and ends here.
                if (complete)
                {
                    EndDeleteMonitoredItems(data, false);
                }
                #region Include in Code Guide

            }
            finally
            {
                if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall)
                {
                    TraceBase<TraceServerModuleInfo>.InterfaceCall("<= ServerManager.BeginDeleteMonitoredItems");
                }
            }
            #endregion
        }

        /// <summary>
        /// Called when a call to delete a monitored item completes.
        /// </summary>
        private void OnDeleteMonitoredItemsComplete(
            MonitoredItemOperationHandle operationHandle,
            object callbackData,
            StatusCode result,
            bool doNotBlockThread)
        {
            #region Include in Code Guide

            if (TraceBase<TraceServerModuleInfo>.IncludeProgramFlow)
            {
                TraceBase<TraceServerModuleInfo>.ProgramFlow("=> ServerManager.OnDeleteMonitoredItemsComplete");
            }
            try
            {
                #endregion
                // callbackData is the DeleteMonitoredItemsAsyncRequestData given when the
                // transaction was opened in BeginDeleteMonitoredItems.
                DeleteMonitoredItemsAsyncRequestData data = callbackData as DeleteMonitoredItemsAsyncRequestData;

                bool complete = false;

                // The manager's result goes through the subscription, and the status it returns,
                // not the raw manager result, is what the client sees for this item.
                StatusCode deleteResult = data.Subscription.DeleteMonitoredItemComplete(
                    data.Context,
                    operationHandle,
                    result);

                // update results.
                lock (data)
                {
                    // Overwrites the BadTimeout placeholder at the item's request index.
                    data.Results[operationHandle.Index] = deleteResult;

                    if (data.OperationComplete())
                    {
                        complete = true;
                    }
                }

                // The callback that sees OperationComplete report true sends the response, passing
                // on the doNotBlockThread value it was called with.
                if (complete)
                {
                    EndDeleteMonitoredItems(data, doNotBlockThread);
                }
                #region Include in Code Guide

            }
            catch (Exception e)
            {
                // Exceptions are traced and swallowed, not thrown back into the manager that
                // invoked the callback.
                TraceBase<TraceServerModuleInfo>.Error(e, "Unexpected error processing OnDeleteMonitoredItemsComplete.");
            }
            finally
            {
                if (TraceBase<TraceServerModuleInfo>.IncludeProgramFlow)
                {
                    TraceBase<TraceServerModuleInfo>.ProgramFlow("<= ServerManager.OnDeleteMonitoredItemsComplete");
                }
            }
            #endregion
        }

        /// <summary>
        /// Second half of DeleteMonitoredItems, called from whichever path saw OperationComplete
        /// report true. It builds a DeleteMonitoredItemsResponse from Results in the same way
        /// EndSetMonitoringMode does.
        /// </summary>
        private void EndDeleteMonitoredItems(DeleteMonitoredItemsAsyncRequestData data, bool doNotBlockThread)
        {
            #region Include in Code Guide

            if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall)
            {
                TraceBase<TraceServerModuleInfo>.InterfaceCall("=> ServerManager.EndDeleteMonitoredItems");
            }
            try
            {
                if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall)
                {
                    TraceBase<TraceServerModuleInfo>.InterfaceCall("DeleteMonitoredItemsResults={0}", new Variant(data.Results));
                }
            #endregion
                // Cancelled requests return without a response or error notification; the exit
                // trace in finally still runs.
                if (data.Context.OperationStatus == StatusCodes.BadRequestCancelledByClient)
                {
                    return;
                }

                // need to update diagnostics to include new string table.
                bool hasError = false;

                // Results holds the codes written by the begin step and by the callbacks; any of
                // them other than Good sets hasError.
                for (int ii = 0; ii < data.Results.Count; ii++)
                {
                    // check the result value.
                    StatusCode result = data.Results[ii];

                    if (data.Results[ii] != StatusCodes.Good)
                    {
                        hasError = true;
                    }
                }

                // update diagnostics.
                if (hasError && (data.Context.DiagnosticsMasks & DiagnosticsMasks.OperationAll) != 0)
                {
                    // For example, with OperationAll requested, Results [Good,
                    // BadMonitoredItemIdInvalid] gives DiagnosticInfos [null, diagnostics for the
                    // invalid id].
                    data.DiagnosticInfos = new DiagnosticInfoCollection();

                    for (int ii = 0; ii < data.Results.Count; ii++)
                    {
                        data.DiagnosticInfos.Add(null);

                        if (data.Results[ii] != StatusCodes.Good)
                        {
                            data.DiagnosticInfos[ii] = CreateDiagnostics(data.Context, data.Results[ii]);
                        }
                    }
                }

                // build response.
                DeleteMonitoredItemsResponse response = new DeleteMonitoredItemsResponse
                {
                    Results = data.Results,
                    DiagnosticInfos = data.DiagnosticInfos
                };

                data.Incoming.Response = response;

                // call OnAsyncRequestComplete.
                OnAsyncRequestComplete(data.Context, data.Incoming, doNotBlockThread);
            }
            catch (Exception e)
            {
                // Failures while building or sending go to OnAsyncRequestError with the flag the
                // caller passed.
                OnAsyncRequestError(data.Context, data.Incoming, doNotBlockThread, e);
            }
            #region Include in Code Guide

            finally
            {
                if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall)
                {
                    TraceBase<TraceServerModuleInfo>.InterfaceCall("<= ServerManager.EndDeleteMonitoredItems");
                }
            }
            #endregion
        }

        /// <summary>
        /// Called by derived classes to stop event monitoring for a monitored item.
        /// </summary>
        public virtual void StopEventMonitoring(StatusCode result, MonitoredItemOperationHandle itemHandle)
        {
            // Uses the same single-read pattern as SetEventMonitoringMode: handlers see the
            // snapshot taken here, and nothing is raised or traced without subscribers.
            System.EventHandler<DeleteEventMonitoredItemEventArgs> handler = EventMonitoringStopped;

            if (handler != null)
            {
                #region Include in Code Guide

                if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall)
                {
                    TraceBase<TraceServerModuleInfo>.InterfaceCall("=> ServerManager.EventMonitoringStopped(NodeId={0}, MonitoredItemId={1}, StatusCode={2})", itemHandle.NodeId, itemHandle.MonitoredItemId, result);
                }
                #endregion
                // Subscribers run synchronously and receive result and itemHandle unchanged.
                handler(this, new DeleteEventMonitoredItemEventArgs() { ItemHandle = itemHandle, StatusCode = result });
                #region Include in Code Guide

                if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall)
                {
                    TraceBase<TraceServerModuleInfo>.InterfaceCall("<= ServerManager.EventMonitoringStopped");
                }
                #endregion
            }
        }

        #endregion

        #region SetTriggering

        /// <summary>
        /// Handles SetTriggering synchronously. SubscriptionManager does the linking and fills one
        /// result collection for each list, and the response is sent before returning. There is no
        /// catch, so exceptions, including BadNothingToDo, reach the caller.
        /// </summary>
        private void SetTriggering(RequestContext context)
        {
            #region Include in Code Guide

            IEndpointIncomingRequest incoming = context.Incoming;
            SetTriggeringRequest request = (SetTriggeringRequest)incoming.Request;
            DiagnosticInfoCollection addDiagnostics = null;
            DiagnosticInfoCollection removeDiagnostics = null;

            if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall)
            {
                TraceBase<TraceServerModuleInfo>.InterfaceCall("=> ServerManager.SetTriggering");

                TraceBase<TraceServerModuleInfo>.InterfaceCall("LinksToAdd={0}", new Variant(request.LinksToAdd));
                TraceBase<TraceServerModuleInfo>.InterfaceCall("LinksToRemove={0}", new Variant(request.LinksToRemove));
            }
            try
            {
                #endregion
                // validate request.
                if ((request.LinksToAdd == null || request.LinksToAdd.Count == 0) && (request.LinksToRemove == null || request.LinksToRemove.Count == 0))
                {
                    // The request is rejected only when both lists are absent or empty; one
                    // non-empty list is enough, so no links to add and two to remove passes.
                    throw new StatusException(StatusCodes.BadNothingToDo);
                }

                StatusCodeCollection addResults;
                StatusCodeCollection removeResults;

                SubscriptionManager.SetTriggering(
                    context,
                    request.SubscriptionId,
                    request.TriggeringItemId,
                    request.LinksToAdd,
                    request.LinksToRemove,
                    out addResults,
                    out removeResults);

                // Diagnostics are derived separately for added and removed links, and each
                // collection is paired with its own results in the response.
                addDiagnostics = UpdateDiagnostics(context, addResults);
                removeDiagnostics = UpdateDiagnostics(context, removeResults);

                SetTriggeringResponse response = new SetTriggeringResponse()
                {
                    AddResults = addResults,
                    AddDiagnosticInfos = addDiagnostics,
                    RemoveResults = removeResults,
                    RemoveDiagnosticInfos = removeDiagnostics
                };

                incoming.Response = response;

                // Completion is signalled with doNotBlockThread false because the response is
                // built on the handling thread.
                OnAsyncRequestComplete(context, incoming, false);
                #region Include in Code Guide

            }
            finally
            {
                if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall)
                {
                    TraceBase<TraceServerModuleInfo>.InterfaceCall("<= ServerManager.SetTriggering");
                }
            }
            #endregion
        }
        #endregion

        #region AddNodes

        /// <summary>
        /// Adds nodes one request item at a time through RootNodeManager and answers synchronously.
        /// The count checks sit outside the try, so their StatusExceptions propagate to the caller,
        /// while later failures go to OnAsyncRequestError.
        /// </summary>
        private void AddNodes(RequestContext context)
        {
            #region Include in Code Guide

            IEndpointIncomingRequest incoming = context.Incoming;
            DiagnosticInfoCollection diagnostics = null;
            AddNodesRequest request = (AddNodesRequest)incoming.Request;

            if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall)
            {
                TraceBase<TraceServerModuleInfo>.InterfaceCall("=> ServerManager.AddNodes");
            }
            #endregion
            if (request.NodesToAdd == null || request.NodesToAdd.Count == 0)
            {
                throw new StatusException(StatusCodes.BadNothingToDo);
            }

            // More items than the session's MaxNodesPerNodeManagement fails the whole call before
            // any node is added.
            if (request.NodesToAdd.Count > m_sessionLimits.MaxNodesPerNodeManagement)
            {
                throw new StatusException(StatusCodes.BadTooManyOperations);
            }

            #region Include in Code Guide

            if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall)
            {
                TraceBase<TraceServerModuleInfo>.InterfaceCall("NodesToAdd.Count={0}", request.NodesToAdd.Count);
                TraceBase<TraceServerModuleInfo>.InterfaceCall("ParentNodeIds={0}", new Variant(new List<ExpandedNodeId>(request.NodesToAdd.Select(i => i.ParentNodeId).Distinct())));
                TraceBase<TraceServerModuleInfo>.InterfaceCall("RequestedNewNodeIds={0}", new Variant(new List<ExpandedNodeId>(request.NodesToAdd.Select(i => i.RequestedNewNodeId).Distinct())));
            }

            #endregion
            #region Customer

            try
            {
                // Each request item adds exactly one result, in order, through a check's continue,
                // the AddNode result or the inner catch, so results[i] matches NodesToAdd[i].
                AddNodesResultCollection results = new AddNodesResultCollection(request.NodesToAdd.Count);

                foreach (AddNodesItem nodeToAdd in request.NodesToAdd)
                {
                    // The inner try turns an exception from one item into that item's status code,
                    // so the rest of the batch still runs.
                    try
                    {
                        // check that the parent was specified.
                        if (NodeId.IsNull(nodeToAdd.ParentNodeId))
                        {
                            results.Add(new AddNodesResult() { StatusCode = StatusCodes.BadParentNodeIdInvalid });
                            continue;
                        }

                        // check that the namespace uri is known.
                        if (nodeToAdd.ParentNodeId.IsAbsolute && NamespaceUris.IndexOf(nodeToAdd.ParentNodeId.NamespaceUri) < 0)
                        {
                            // An absolute parent id whose namespace URI is not in NamespaceUris is
                            // reported as BadParentNodeIdInvalid, the same as a missing parent.
                            results.Add(new AddNodesResult() { StatusCode = StatusCodes.BadParentNodeIdInvalid });
                            continue;
                        }

                        // check that the namespace uri is known.
                        if (!NodeId.IsNull(nodeToAdd.TypeDefinition) && nodeToAdd.TypeDefinition.IsAbsolute && NamespaceUris.IndexOf(nodeToAdd.TypeDefinition.NamespaceUri) < 0)
                        {
                            // The type definition is checked only when present; a null one passes
                            // this check.
                            results.Add(new AddNodesResult() { StatusCode = StatusCodes.BadTypeDefinitionInvalid });
                            continue;
                        }

                        NodeId requestedNodeId = null;

                        // convert the requested node id.
                        if (!NodeId.IsNull(nodeToAdd.RequestedNewNodeId))
                        {
                            // An unknown namespace on the requested id does not fail the item: the
                            // id is dropped and AddNode receives a null RequestedNodeId.
                            if (nodeToAdd.RequestedNewNodeId.IsAbsolute && NamespaceUris.IndexOf(nodeToAdd.RequestedNewNodeId.NamespaceUri) < 0)
                            {
                                requestedNodeId = null;
                            }
                            else
                            {
                                // Ids that are not absolute, or whose URI is known, are converted
                                // to local NodeIds against NamespaceUris.
                                requestedNodeId = nodeToAdd.RequestedNewNodeId.ToNodeId(NamespaceUris);
                            }
                        }

                        // build the settings which are used to customize the behavior of AddNode.
                        AddNodeSettings settings = new AddNodeSettings()
                        {
                            ParentNodeId = nodeToAdd.ParentNodeId.ToNodeId(NamespaceUris),
                            ReferenceTypeId = nodeToAdd.ReferenceTypeId,
                            RequestedNodeId = requestedNodeId,
                            BrowseName = nodeToAdd.BrowseName,
                            TypeDefinitionId = nodeToAdd.TypeDefinition.ToNodeId(NamespaceUris),
                            Attributes = ExtensionObject.GetObject<NodeAttributes>(nodeToAdd.NodeAttributes),
                            Persistent = true
                        };

                        NodeId nodeId = null;

                        // attempt to add the node.
                        StatusCode error = RootNodeManager.AddNode(context, settings, out nodeId);

                        // AddNode's status and the id it returned through nodeId go into the
                        // result unchanged.
                        results.Add(new AddNodesResult() { StatusCode = error, AddedNodeId = nodeId });
                    }
                    catch (Exception e)
                    {
                        // An exception becomes a result whose status code is built from the
                        // exception, with no AddedNodeId.
                        results.Add(new AddNodesResult() { StatusCode = new StatusCode(e) });
                    }
                }

                bool hasError = false;

                foreach (AddNodesResult result in results)
                {
                    // Unlike the delete and monitoring-mode paths, diagnostics here are triggered
                    // by a status code that carries a Diagnostics object, not by a non-Good code,
                    // and the first such result stops the scan.
                    if (result.StatusCode.Diagnostics != null)
                    {
                        hasError = true;
                        break;
                    }
                }

                if (hasError)
                {
                    // When triggered, CreateDiagnostics receives every result's status code in
                    // request order, so the diagnostics cover the whole batch. DiagnosticsMasks
                    // are not tested in this method.
                    diagnostics = CreateDiagnostics(context, results.Select(c => c.StatusCode));
                }

                AddNodesResponse response = new AddNodesResponse()
                {
                    DiagnosticInfos = diagnostics,
                    Results = results
                };

                incoming.Response = response;

                OnAsyncRequestComplete(context, incoming, false);
            }
            catch (Exception e)
            {
                // Failures outside the per-item try, such as while building or sending the
                // response, go to OnAsyncRequestError with doNotBlockThread false.
                OnAsyncRequestError(context, incoming, false, e);
            }
            #endregion

            #region Include in Code Guide

            finally
            {
                if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall)
                {
                    TraceBase<TraceServerModuleInfo>.InterfaceCall("<= ServerManager.AddNodes");
                }
            }
            #endregion
        }
        #endregion
    }
}
