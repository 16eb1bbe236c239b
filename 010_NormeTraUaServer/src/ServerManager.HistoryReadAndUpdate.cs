/*
 * Runs the server side of history event reads and history data updates: each request is checked
 * against its limits and encodings, and each node in it is routed to the history manager that its
 * node handle names. Both paths work in two passes. The first resolves handles, opens one
 * transaction per distinct manager and stores a null placeholder result per node; the second
 * starts each operation, and then every transaction is finished. Results reach a shared request
 * data object, either directly or through completion callbacks that lock it, at the operation's
 * original index. Whichever caller sees the request complete builds the response, where unfilled
 * results become BadTimeout.
 */
using System;
using System.Collections;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Security.Cryptography.X509Certificates;
using NormeTra.UaBase;
using NormeTra.UaServer.Model;
namespace NormeTra.UaServer
{
    /// <summary>
    /// This class manages all operations initiated by a Session.
    /// It conforms the Services, classifies the operations
    /// and forwards the operation requests to the respective managers.
    /// </summary>
    public partial class ServerManager : SessionServerBase, IServerMethods, IServerConfigurationMethods, ITraceObjectMethods
    {
        #region HistoryRead
        /// <summary>
        /// Event history read.
        /// </summary>
        private void BeginHistoryReadEvent(
            RequestContext context,
            IEndpointIncomingRequest incoming,
            HistoryReadRequest request,
            HistoryReadDetails details,
            TransactionType transactionType)
        {
            // Values below Source or above Neither lie outside the TimestampsToReturn enumeration
            // range and are rejected for the whole request.
            if (request.TimestampsToReturn < TimestampsToReturn.Source || request.TimestampsToReturn > TimestampsToReturn.Neither)
            { // Invalid timestamps spec
                // For an empty NodesToRead the helper returns true, so in that case an
                // out-of-range value alone raises no error.
                if (!AllNodesToReadHaveContinuationPoint(request.NodesToRead))
                {
                    throw new StatusException(StatusCodes.BadTimestampsToReturnInvalid);
                }
                // if it has continuation point, will ignore check TimestampsToReturn
            }
            // The limit is checked before any result or transaction is created, so an oversized
            // request fails as a whole rather than per node.
            if (request.NodesToRead.Count > m_sessionLimits.MaxNodesPerHistoryEventRead)
            {
                throw new StatusException(StatusCodes.BadTooManyOperations);
            }

            // Exactly one result is appended per node on every branch below, in node order, so
            // results[i] always belongs to NodesToRead[i]; the operation handles keep that index
            // for the second pass and the callbacks.
            HistoryReadResultCollection results = new HistoryReadResultCollection(request.NodesToRead.Count);
            List<HistoryEventOperationHandle> operationHandles =
                new List<HistoryEventOperationHandle>(request.NodesToRead.Count);
            // Keyed by read manager so that all nodes served by one manager share a single
            // transaction, opened on first sight and finished after every operation was started.
            Dictionary<IHistoryReadEventManager, HistoryEventTransactionHandle> txHandles = new Dictionary<IHistoryReadEventManager, HistoryEventTransactionHandle>();

            // This object is passed to each manager as callback data and is the object the
            // completion callbacks lock; OperationComplete is called on it for each node that
            // finishes in this method, and by the callbacks for the rest.
            HistoryReadAsyncRequestData data = new HistoryReadAsyncRequestData
            {
                Context = context,
                Incoming = incoming,
                Request = request,
                Results = results,
                OperationCount = request.NodesToRead.Count
            };
            // Becomes true once any OperationComplete call here reports the request done; while it
            // stays false, the response is left to the completion callbacks.
            bool requestComplete = false;

            for (int ii = 0; ii < request.NodesToRead.Count; ii++)
            {
                // With ReleaseContinuationPoints no history is read: each node's continuation
                // point is only restored from the session and disposed, and no manager or
                // transaction is involved.
                if (request.ReleaseContinuationPoints)
                {
                    // if release the continution point
                    HistoryContinuationPoint historyContinutionPoint = context.Session.RestoreHistoryContinuationPoint(request.NodesToRead[ii].ContinuationPoint);
                    // A point the session cannot restore fails only this node with
                    // BadContinuationPointInvalid; the remaining nodes still go on.
                    if (historyContinutionPoint == null)
                    {
                        results.Add(new HistoryReadResult { StatusCode = StatusCodes.BadContinuationPointInvalid });
                    }
                    else
                    {
                        historyContinutionPoint.Dispose();
                        results.Add(new HistoryReadResult { StatusCode = StatusCodes.Good });
                    }
                    // OperationComplete is written first so it is evaluated on every pass; with
                    // the operands swapped, the || would skip the call once requestComplete was
                    // already true.
                    requestComplete = data.OperationComplete() || requestComplete;
                }
                else
                {
                    // find the Read Manager.
                    HistoryEventHandle nodeHandle = null;
                    // The handle names the read manager for the node; a bad status from the lookup
                    // becomes this node's result and no operation is started for it.
                    StatusCode statusCode = RootNodeManager.GetHistoryEventHandle(context, request.NodesToRead[ii].NodeId, out nodeHandle);

                    if (StatusCode.IsBad(statusCode))
                    {
                        results.Add(new HistoryReadResult { StatusCode = statusCode });

                        requestComplete = data.OperationComplete() || requestComplete;
                        continue;
                    }

                    // start the transaction if first time see.
                    HistoryEventTransactionHandle txHandle = null;
                    if (!txHandles.TryGetValue(nodeHandle.ReadManager, out txHandle))
                    {
                        // The transaction is given the request's total node count, not only the
                        // nodes this manager serves, plus OnHistoryReadEventComplete and the
                        // shared data so the manager can report each operation back.
                        statusCode = nodeHandle.ReadManager.BeginHistoryReadEventTransaction(
                            context,
                            (uint)request.NodesToRead.Count,
                            transactionType,
                            (ReadEventDetails)details,
                            OnHistoryReadEventComplete,
                            data,
                            out txHandle);

                        // A failed transaction start is not stored, so the next node with the same
                        // manager tries to open it again.
                        if (StatusCode.IsBad(statusCode))
                        {
                            results.Add(new HistoryReadResult { StatusCode = statusCode });
                            requestComplete = data.OperationComplete() || requestComplete;
                            continue;
                        }

                        txHandles.Add(nodeHandle.ReadManager, txHandle);
                    }

                    // create a handle which remembers all information about the operation.
                    operationHandles.Add(new HistoryEventOperationHandle(nodeHandle) { Index = ii, Transaction = txHandle });

                    // save the index of the operation handle.
                    results.Add(null);
                }
            }
            // Operations start only after the first pass, so every result slot already exists,
            // null for pending nodes, before any manager can report into it.
            if (operationHandles.Count > 0)
            {
                // Begin history read operation.
                for (int ii = 0; ii < operationHandles.Count; ii++)
                {
                    HistoryEventOperationHandle operationHandle = operationHandles[ii];
                    // The handle carries Index and Transaction, which the completion callback uses
                    // to place its result.
                    StatusCode statusCode = operationHandle.ReadManager.BeginHistoryReadEvent(
                        operationHandles[ii],
                        request.NodesToRead[operationHandle.Index]);

                    // if an error occured notify the request.
                    if (StatusCode.IsBad(statusCode))
                    {
                        // Locks the same object the completion callbacks lock, because managers
                        // may already be reporting other operations of this request while this
                        // loop runs.
                        lock (data)
                        {
                            results[operationHandle.Index] = new HistoryReadResult { StatusCode = statusCode };
                            requestComplete = data.OperationComplete() || requestComplete;
                        }
                    }
                }
            }

            // Finish the transaction.
            foreach (System.Collections.Generic.KeyValuePair<IHistoryReadEventManager, HistoryEventTransactionHandle> txHandle in txHandles)
            {
                // Every opened transaction is finished, even one whose operations all failed to
                // start.
                txHandle.Key.FinishHistoryReadEventTransaction(txHandle.Value);
            }

            // True only when the nodes finished in this method completed the request, so the
            // response is sent here with doNotBlockThread false.
            if (requestComplete)
            {
                EndHistoryRead(data, false);
            }
        }
        /// <summary>
        /// Read History Data complete.
        /// </summary>
        private void OnHistoryReadDataComplete(
            HistoryDataOperationHandle operationHandle,
            object callbackData,
            HistoryReadResult result,
            bool doNotBlockThread)
        {
            if (TraceBase<TraceServerModuleInfo>.IncludeProgramFlow)
            {
                TraceBase<TraceServerModuleInfo>.ProgramFlow("=> ServerManager.OnHistoryReadComplete");
            }
            
            try
            {
                // callbackData is expected to be the HistoryReadAsyncRequestData given to the
                // manager when its transaction was opened.
                HistoryReadAsyncRequestData data = callbackData as HistoryReadAsyncRequestData;
                bool completeRequest = false;
                // Writing the slot and calling OperationComplete under one lock keeps concurrent
                // callbacks and the starting loop from interleaving on the same request.
                lock (data)
                {
                    // save the results.
                    data.Results[operationHandle.Index] = result;

                    // check if request is complete
                    completeRequest = data.OperationComplete() || completeRequest;
                }
                // EndHistoryRead runs outside the lock, so building and sending the response does
                // not hold up other callbacks on this data.
                if (completeRequest)
                {
                    EndHistoryRead(data, doNotBlockThread);
                }
            }
            catch (Exception exception)
            {
                // Exceptions are traced and not rethrown, so a failure here does not propagate
                // back into the manager that reported the result.
                TraceBase<TraceServerModuleInfo>.Error(exception, "Unexpected error processing OnHistoryReadComplete.");
            }
            finally
            {
                if (TraceBase<TraceServerModuleInfo>.IncludeProgramFlow)
                {
                    TraceBase<TraceServerModuleInfo>.ProgramFlow("<= ServerManager.OnHistoryReadComplete");
                }
            }
        }

        /// <summary>
        /// Read History Event complete.
        /// </summary>
        private void OnHistoryReadEventComplete(
            HistoryEventOperationHandle operationHandle,
            object callbackData,
            HistoryReadResult result,
            bool doNotBlockThread)
        {
            if (TraceBase<TraceServerModuleInfo>.IncludeProgramFlow)
            {
                TraceBase<TraceServerModuleInfo>.ProgramFlow("=> ServerManager.OnHistoryReadEventComplete");
            }
            
            try
            {
                // Same pattern as OnHistoryReadDataComplete; this is the callback
                // BeginHistoryReadEvent registers with each event read transaction.
                HistoryReadAsyncRequestData data = callbackData as HistoryReadAsyncRequestData;
                bool completeRequest = false;
                lock (data)
                {
                    // save the results.
                    data.Results[operationHandle.Index] = result;

                    // check if request is complete
                    completeRequest = data.OperationComplete() || completeRequest;
                }
                if (completeRequest)
                {
                    EndHistoryRead(data, doNotBlockThread);
                }
            }
            catch (Exception exception)
            {
                TraceBase<TraceServerModuleInfo>.Error(exception, "Unexpected error processing OnHistoryReadEventComplete.");
            }
            finally
            {
                if (TraceBase<TraceServerModuleInfo>.IncludeProgramFlow)
                {
                    TraceBase<TraceServerModuleInfo>.ProgramFlow("<= ServerManager.OnHistoryReadEventComplete");
                }
            }
        }

        /// <summary>
        /// Called when an HistoryRead is complete
        /// </summary>
        /// <param name="data">The data.</param>
        /// <param name="doNotBlockThread">If calling from an event dispatch</param>
        private void EndHistoryRead(HistoryReadAsyncRequestData data, bool doNotBlockThread)
        {
            if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall)
            {
                TraceBase<TraceServerModuleInfo>.InterfaceCall("=> ServerManager.EndHistoryRead");
            }
            
            try
            {
                // Read has been canceled
                if (data.Context.OperationStatus == StatusCodes.BadRequestCancelledByRequest)
                {
                    return;
                }
                bool containsError = false;
                for (int ii = 0; ii < data.Results.Count; ii++)
                {
                    // A null slot belongs to a node that got an operation handle but reported no
                    // result; it is sent as BadTimeout so the response still has one entry per
                    // node.
                    if (data.Results[ii] == null)
                    {
                        data.Results[ii] = new HistoryReadResult { StatusCode = StatusCodes.BadTimeout };
                    }
                    // Diagnostics are built only if at least one status carries Diagnostics;
                    // otherwise DiagnosticInfos keeps whatever the data object already held.
                    if (data.Results[ii].StatusCode.Diagnostics != null) containsError = true;
                }
                if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall)
                {
                    TraceBase<TraceServerModuleInfo>.InterfaceCall("HistoryReadResults={0}",
                        new Variant(new List<StatusCode>(data.Results.Select(i => i.StatusCode))));
                }
                // fill the diagnostics.
                if (containsError)
                {
                    data.DiagnosticInfos = CreateDiagnostics(data.Context, data.Results.Select(c => c.StatusCode));
                }
                // Results of the operation
                HistoryReadResponse historyReadResponse = new HistoryReadResponse
                {
                    Results = data.Results,
                    DiagnosticInfos = data.DiagnosticInfos
                };
                data.Incoming.Response = historyReadResponse;
                // The response is assigned to the incoming request before completion is signalled;
                // doNotBlockThread is passed through unchanged from the caller.
                OnAsyncRequestComplete(data.Context, data.Incoming, doNotBlockThread);
            }
            catch (Exception exception)
            {
                // Any exception while building or sending the response goes to OnAsyncRequestError
                // with the same context and incoming request.
                OnAsyncRequestError(data.Context, data.Incoming, doNotBlockThread, exception);
            }
            finally
            {
                if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall)
                {
                    TraceBase<TraceServerModuleInfo>.InterfaceCall("<= ServerManager.EndHistoryRead");
                }
            }
        }
        #endregion

        #region Rewrite of SessionServerBase --> ServerManager
        /// <summary>
        /// Returns true only when every node has a non-null continuation point, and true for an
        /// empty sequence; for example, two nodes where the second has a null point return false at
        /// the second.
        /// </summary>
        private bool AllNodesToReadHaveContinuationPoint(IEnumerable<HistoryReadValueId> nodesToRead)
        {
            foreach (HistoryReadValueId node in nodesToRead)
            {
                if (node.ContinuationPoint == null) return false;
            }
            return true;
        }
        #endregion

        #region HistoryUpdate
        /// <summary>
        /// Updates the history data or events for one or more nodes.
        /// </summary>
        private void BeginHistoryUpdate(RequestContext context)
        {
            // This method has no catch: the StatusExceptions thrown by the checks below propagate
            // to its caller, with only the trace in finally.
            if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall)
            {
                TraceBase<TraceServerModuleInfo>.InterfaceCall("=> ServerManager.BeginHistoryUpdate");
            }
            
            try
            {
                IEndpointIncomingRequest incoming = context.Incoming;
                // The cast assumes the incoming request is a HistoryUpdateRequest.
                HistoryUpdateRequest request = (HistoryUpdateRequest)incoming.Request;

                if (request.HistoryUpdateDetails == null || request.HistoryUpdateDetails.Count == 0)
                {
                    throw new StatusException(StatusCodes.BadNothingToDo);
                }

                // Checked here for every update kind, event updates included, before the kinds are
                // told apart.
                if (request.HistoryUpdateDetails.Count > m_sessionLimits.MaxNodesPerHistoryDataUpdate)
                {
                    throw new StatusException(StatusCodes.BadTooManyOperations);
                }

                if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall)
                {
                    TraceBase<TraceServerModuleInfo>.InterfaceCall("HistoryUpdateDetails.Count={0}",
                        request.HistoryUpdateDetails.Count);
                }
                
                // check that all type ids match.
                ExpandedNodeId expandedNodeIdTypeId = null;
                // All details must share one TypeId; the first sets the reference and any later
                // different one fails the whole request, for example an UpdateDataDetails followed
                // by a DeleteAtTimeDetails gives BadHistoryOperationInvalid.
                for (int ii = 0; ii < request.HistoryUpdateDetails.Count; ii++)
                {
                    if (expandedNodeIdTypeId == null)
                    {
                        expandedNodeIdTypeId = request.HistoryUpdateDetails[ii].TypeId;
                    }
                    else if (expandedNodeIdTypeId != request.HistoryUpdateDetails[ii].TypeId)
                    {
                        throw new StatusException(StatusCodes.BadHistoryOperationInvalid);
                    }
                }
                
                // Identify the type of update.
                uint? updateTypeId = expandedNodeIdTypeId.Identifier as uint?;

                // Only a numeric identifier in namespace 0 that is not absolute can match the
                // standard ids below; a non-numeric identifier makes the as-cast yield null.
                if (expandedNodeIdTypeId.NamespaceIndex != 0 || expandedNodeIdTypeId.IsAbsolute || updateTypeId == null)
                {
                    throw new StatusException(StatusCodes.BadHistoryOperationInvalid);
                }

                TransactionType transactionType = TransactionType.Unknown;

                // Each update kind is accepted by its data type id or by either of its default XML
                // and binary encoding ids; for example an UpdateDataDetails sent with its binary
                // encoding id maps to HistoryUpdateData.
                switch (updateTypeId.Value)
                {
                    case DataTypeIds.UpdateDataDetails:
                    case ObjectIds.UpdateDataDetails_Encoding_DefaultXml:
                    case ObjectIds.UpdateDataDetails_Encoding_DefaultBinary:
                    {
                        transactionType = TransactionType.HistoryUpdateData;
                    }
                        break;
                    case DataTypeIds.UpdateEventDetails:
                    case ObjectIds.UpdateEventDetails_Encoding_DefaultXml:
                    case ObjectIds.UpdateEventDetails_Encoding_DefaultBinary:
                    {
                        transactionType = TransactionType.HistoryUpdateEvents;
                    }
                        break;
                    case DataTypeIds.DeleteRawModifiedDetails:
                    case ObjectIds.DeleteRawModifiedDetails_Encoding_DefaultXml:
                    case ObjectIds.DeleteRawModifiedDetails_Encoding_DefaultBinary:
                    {
                        transactionType = TransactionType.HistoryDeleteRaw;
                    }
                        break;
                    case DataTypeIds.DeleteAtTimeDetails:
                    case ObjectIds.DeleteAtTimeDetails_Encoding_DefaultXml:
                    case ObjectIds.DeleteAtTimeDetails_Encoding_DefaultBinary:
                    {
                        transactionType = TransactionType.HistoryDeleteAtTime;
                    }
                        break;
                    case DataTypeIds.DeleteEventDetails:
                    case ObjectIds.DeleteEventDetails_Encoding_DefaultXml:
                    case ObjectIds.DeleteEventDetails_Encoding_DefaultBinary:
                    {
                        transactionType = TransactionType.HistoryDeleteEvents;
                    }
                        break;
                    case DataTypeIds.UpdateStructureDataDetails:
                    case ObjectIds.UpdateStructureDataDetails_Encoding_DefaultXml:
                    case ObjectIds.UpdateStructureDataDetails_Encoding_DefaultBinary:
                    {
                        transactionType = TransactionType.HistoryUpdateStructured;
                    }
                        break;
                }

                // Any other numeric id leaves Unknown and is reported as unsupported rather than
                // invalid.
                if (transactionType == TransactionType.Unknown)
                {
                    throw new StatusException(StatusCodes.BadHistoryOperationUnsupported);
                }

                // update the event history.
                if (transactionType == TransactionType.HistoryUpdateEvents || transactionType == TransactionType.HistoryDeleteEvents)
                {
                    // Event updates and event deletions go to BeginHistoryUpdateEvent; the four
                    // remaining kinds continue to the data path.
                    BeginHistoryUpdateEvent(context, incoming, request, transactionType);
                    return;
                }
                // update the data history using the async interface.
                BeginHistoryUpdateData(context, incoming, request, transactionType);
            }
            finally
            {
                if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall)
                {
                    TraceBase<TraceServerModuleInfo>.InterfaceCall("<= ServerManager.BeginHistoryUpdate");
                }
            }
        }

        /// <summary>
        /// Updates the history data for one or more nodes.
        /// </summary>
        private void BeginHistoryUpdateData(
            RequestContext context,
            IEndpointIncomingRequest incoming,
            HistoryUpdateRequest request,
            TransactionType transactionType)
        {
            // Repeats the count check from BeginHistoryUpdate, so the limit also holds within this
            // method.
            if (request.HistoryUpdateDetails.Count > m_sessionLimits.MaxNodesPerHistoryDataUpdate)
            {
                throw new StatusException(StatusCodes.BadTooManyOperations);
            }

            // As in the read path, exactly one result is appended per detail in request order,
            // keeping results[i] aligned with HistoryUpdateDetails[i].
            HistoryUpdateResultCollection results = new HistoryUpdateResultCollection(request.HistoryUpdateDetails.Count);
            List<HistoryDataOperationHandle> operationHandles =
                new List<HistoryDataOperationHandle>(request.HistoryUpdateDetails.Count);
            Dictionary<IHistoryUpdateDataManager, HistoryDataTransactionHandle> txHandles = new Dictionary<IHistoryUpdateDataManager, HistoryDataTransactionHandle>();

            HistoryUpdateAsyncRequestData data = new HistoryUpdateAsyncRequestData
            {
                Context = context,
                Incoming = incoming,
                Request = request,
                Results = results,
                OperationCount = request.HistoryUpdateDetails.Count
            };
            bool requestComplete = false;

            for (int ii = 0; ii < request.HistoryUpdateDetails.Count; ii++)
            {
                // The details are decoded again in the second pass from the same ExtensionObject,
                // since only the handle and index are kept.
                HistoryUpdateDetails operationDetails = ExtensionObject.GetObject<HistoryUpdateDetails>(request.HistoryUpdateDetails[ii]);

                // find the Update Manager.
                HistoryDataHandle nodeHandle = null;
                // Stays at its default unless the switch sets BadNotSupported; the handle lookup
                // runs only while it tests good.
                StatusCode statusCode = new StatusCode();

                NodeId nodeId = null;
                switch (transactionType)
                {
                    case TransactionType.HistoryUpdateData:
                        nodeId = ((UpdateDataDetails)operationDetails).NodeId;
                        break;

                    case TransactionType.HistoryUpdateStructured:
                        nodeId = ((UpdateStructureDataDetails)operationDetails).NodeId;
                        break;

                    case TransactionType.HistoryDeleteRaw:
                        nodeId = ((DeleteRawModifiedDetails)operationDetails).NodeId;
                        break;
                    case TransactionType.HistoryDeleteAtTime:
                        nodeId = ((DeleteAtTimeDetails)operationDetails).NodeId;
                        break;
                    // The event kinds have no case here, so any detail of another kind fails with
                    // BadNotSupported.
                    default:
                        statusCode = StatusCodes.BadNotSupported;
                        break;
                }

                if (statusCode.IsGood())
                {
                    statusCode = RootNodeManager.GetHistoryDataHandle(context, nodeId, out nodeHandle);
                }

                if (StatusCode.IsBad(statusCode))
                {
                    results.Add(new HistoryUpdateResult { StatusCode = statusCode });
                    requestComplete = data.OperationComplete() || requestComplete;
                    continue;
                }

                // A handle found without an update manager fails that detail with BadNotSupported
                // instead of opening a transaction.
                if (nodeHandle.UpdateManager == null)
                {
                    results.Add(new HistoryUpdateResult { StatusCode = StatusCodes.BadNotSupported });
                    requestComplete = data.OperationComplete() || requestComplete;
                    continue;
                }

                // start the transaction if first time see.
                HistoryDataTransactionHandle txHandle = null;
                if (!txHandles.TryGetValue(nodeHandle.UpdateManager, out txHandle))
                {
                    // One transaction per update manager, given the request's total detail count
                    // and reporting through OnHistoryUpdateDataComplete with the shared data.
                    statusCode = nodeHandle.UpdateManager.BeginHistoryUpdateDataTransaction(
                        context,
                        (uint)request.HistoryUpdateDetails.Count,
                        transactionType,
                        OnHistoryUpdateDataComplete,
                        data,
                        out txHandle);

                    // A failed transaction start is not cached, so the next detail for the same
                    // manager retries it.
                    if (StatusCode.IsBad(statusCode))
                    {
                        results.Add(new HistoryUpdateResult { StatusCode = statusCode });
                        requestComplete = data.OperationComplete() || requestComplete;
                        continue;
                    }

                    txHandles.Add(nodeHandle.UpdateManager, txHandle);
                }

                // create a handle which remembers all information about the operation.
                operationHandles.Add(new HistoryDataOperationHandle(nodeHandle) { Index = ii, Transaction = txHandle });

                // save the index of the operation handle.
                results.Add(null);
            }

            if (operationHandles.Count > 0)
            {
                // Begin history update operation.
                for (int ii = 0; ii < operationHandles.Count; ii++)
                {
                    HistoryDataOperationHandle operationHandle = operationHandles[ii];

                    HistoryUpdateDetails operationDetails = ExtensionObject.GetObject<HistoryUpdateDetails>(request.HistoryUpdateDetails[operationHandle.Index]);

                    // Starts as BadNotSupported so a transaction type without a case below fails
                    // the operation instead of leaving its slot null.
                    StatusCode statusCode = StatusCodes.BadNotSupported;

                    switch (transactionType)
                    {
                        case TransactionType.HistoryUpdateData:
                            statusCode = operationHandle.UpdateManager.BeginHistoryUpdateData(
                                operationHandles[ii],
                                (UpdateDataDetails)operationDetails);
                            break;

                        case TransactionType.HistoryUpdateStructured:
                            statusCode = operationHandle.UpdateManager.BeginHistoryUpdateStructureData(
                                operationHandles[ii],
                                (UpdateStructureDataDetails)operationDetails);
                            break;
                        case TransactionType.HistoryDeleteRaw:
                            statusCode = operationHandle.UpdateManager.BeginHistoryDeleteRaw(
                                operationHandles[ii],
                                (DeleteRawModifiedDetails)operationDetails);
                            break;
                        case TransactionType.HistoryDeleteAtTime:
                            statusCode = operationHandle.UpdateManager.BeginHistoryDeleteAtTime(
                                operationHandles[ii],
                                (DeleteAtTimeDetails)operationDetails);
                            break;
                    }

                    // if an error occured notify the request.
                    if (StatusCode.IsBad(statusCode))
                    {
                        // Locked as in the read path, since callbacks for updates already started
                        // may write into results at the same time.
                        lock (data)
                        {
                            results[operationHandle.Index] = new HistoryUpdateResult { StatusCode = statusCode };
                            requestComplete = data.OperationComplete() || requestComplete;
                        }
                    }
                }
            }

            // Finish the transaction.
            foreach (System.Collections.Generic.KeyValuePair<IHistoryUpdateDataManager, HistoryDataTransactionHandle> txHandle in txHandles)
            {
                // Every opened transaction is finished after all operations were started, whatever
                // their outcome.
                txHandle.Key.FinishHistoryUpdateDataTransaction(txHandle.Value);
            }
            
            // Completes the request here only when the details finished in this method completed
            // it; otherwise completion is left to the callbacks.
            if (requestComplete)
            {
                EndHistoryUpdate(data, false);
            }
        }
        #endregion
    }
}
