/*
 * Handles the Call and HistoryRead services and the completion of asynchronous writes for the
 * server manager. Each Begin method validates the request, resolves a handle for each operation
 * through RootNodeManager and opens one transaction per manager. It then starts each operation and
 * collects results in a shared request data object, whose OperationComplete return value signals
 * that the last operation has reported. Whichever caller sees that signal (the Begin method
 * itself, or a completion callback such as OnCallComplete) calls the matching End method, which
 * adds diagnostics and passes the response to OnAsyncRequestComplete. Shared results are updated
 * under a lock on that data object.
 */
using System;
using System.Linq;
using System.Data;
using System.Collections.Generic;
using NormeTra.UaBase;
using NormeTra.UaServer.Model;

namespace NormeTra.UaServer
{
    /// <summary>
    /// Implements the interface that allows the binding layer to access an OPC UA server.
    /// </summary>
    public partial class ServerManager : SessionServerBase, IServerMethods, IServerConfigurationMethods, ITraceObjectMethods
    {
        #region Private Methods
        /// <summary>
        /// Called when an asynchronous write completes.
        /// </summary>
        private void EndWrite(WriteAsyncRequestData data, bool doNotBlockThread)
        {
            // trace call.
            if (TraceServerModule.IncludeInterfaceCall)
            {
                TraceServerModule.InterfaceCall("=> ServerManager.EndWrite");
            }

            // process request.
            try
            {
                // trace call.
                if (TraceServerModule.IncludeInterfaceCall)
                {
                    TraceServerModule.InterfaceCall("TranslateResults={0}", new Variant(data.Results));
                }

                // check request has already terminated.
                if (data.Context.OperationStatus == StatusCodes.BadRequestCancelledByRequest)
                {
                    // On cancellation this returns without setting a response and without calling
                    // OnAsyncRequestComplete or OnAsyncRequestError; only the exit trace in the
                    // finally block still runs.
                    return;
                }

                // check results and build a diagnostics list in case something goes wrong.
                bool invalidItems = false;

                // This first pass only detects whether any result is not Good, so the diagnostics
                // collection is allocated only when needed; for example, results [Good,
                // BadNodeIdUnknown] set invalidItems.
                for (int ii = 0; ii < data.Results.Count; ii++)
                {
                    StatusCode result = data.Results[ii];

                    if (result != StatusCodes.Good)
                    {
                        invalidItems = true;
                    }
                }

                // Diagnostics are built only when at least one write failed and the client's
                // DiagnosticsMasks requests some operation-level diagnostics; otherwise
                // data.DiagnosticInfos is left as it was.
                if (invalidItems && ((int)data.Context.DiagnosticsMasks & (int)DiagnosticsMask.OperationAll) != 0)
                {
                    data.DiagnosticInfos = new DiagnosticInfoCollection();

                    // The diagnostics list stays parallel to Results: one entry per result, null
                    // for Good ones, so results [Good, Bad] give [null, diagnostic].
                    for (int ii = 0; ii < data.Results.Count; ii++)
                    {
                        data.DiagnosticInfos.Add(null);

                        if (data.Results[ii] != StatusCodes.Good)
                        {
                            data.DiagnosticInfos[ii] = CreateDiagnostics(data.Context, data.Results[ii]);
                        }
                    }
                }

                // write response,
                WriteResponse response = new WriteResponse()
                {
                    Results = data.Results,
                    DiagnosticInfos = data.DiagnosticInfos
                };

                // The response is stored on the incoming request before completion is signalled.
                data.Incoming.Response = response;

                OnAsyncRequestComplete(data.Context, data.Incoming, doNotBlockThread);
            }
            catch (Exception e)
            {
                // Any exception while building the response is reported through
                // OnAsyncRequestError with the same doNotBlockThread flag instead of propagating
                // to the caller.
                OnAsyncRequestError(data.Context, data.Incoming, doNotBlockThread, e);
            }
            finally
            {
                // trace call.
                if (TraceServerModule.IncludeInterfaceCall)
                {
                    TraceServerModule.InterfaceCall("<= ServerManager.EndWrite");
                }
            }
        }
        #endregion

        #region Call Handlers
        /// <summary>
        /// Calls the specified methods.
        /// </summary>
        private void BeginCall(
            RequestContext context)
        {
            // trace call.
            if (TraceServerModule.IncludeInterfaceCall)
            {
                TraceServerModule.InterfaceCall("=> ServerManager.BeginCall");
            }

            // process request.
            try
            {
                // validate arguments.
                IEndpointIncomingRequest incoming = context.Incoming;

                // Exceptions raised here, including the StatusExceptions below, are not caught in
                // this method; they leave through the finally block and fail the whole request
                // rather than a single operation.
                CallRequest request = (CallRequest)incoming.Request;

                if (request.MethodsToCall == null || request.MethodsToCall.Count == 0)
                {
                    throw new StatusException(StatusCodes.BadNothingToDo);
                }

                // The limit comes from the session limits; with a limit of 1000, a request with
                // 1001 methods fails as a whole with BadTooManyOperations before any manager is
                // contacted.
                if (request.MethodsToCall.Count > m_sessionLimits.MaxNodesPerMethodCall)
                {
                    throw new StatusException(StatusCodes.BadTooManyOperations);
                }

                // trace call.
                if (TraceServerModule.IncludeInterfaceCall)
                {
                    TraceServerModule.InterfaceCall("MethodsToCall.Count={0}", request.MethodsToCall.Count);
                    // Only distinct ids are traced, so repeated calls on the same object appear
                    // once.
                    TraceServerModule.InterfaceCall("ObjectIds={0}", new Variant(new List<NodeId>(request.MethodsToCall.Select(i => i.ObjectId).Distinct())));
                    TraceServerModule.InterfaceCall("MethodIds={0}", new Variant(new List<NodeId>(request.MethodsToCall.Select(i => i.MethodId).Distinct())));
                }

                // create operation handles.
                List<MethodOperationHandle> handles = new List<MethodOperationHandle>(request.MethodsToCall.Count);

                // allocate the list of results.
                CallMethodResultCollection results = new CallMethodResultCollection(request.MethodsToCall.Count);

                // create method transactions.
                Dictionary<IMethodManager, TransactionHandle> transactions = new Dictionary<IMethodManager, TransactionHandle>();

                // This object is shared between this method and the OnCallComplete callbacks.
                // Every operation calls OperationComplete once, whether it fails here or finishes
                // later, and the code treats a true return as meaning all OperationCount
                // operations have reported.
                CallAsyncRequestData data = new CallAsyncRequestData()
                {
                    Context = context,
                    Incoming = incoming,
                    Request = request,
                    Results = results,
                    OperationCount = request.MethodsToCall.Count,
                };

                // Records whether one of this thread's OperationComplete calls reported the last
                // operation. OperationComplete is on the left of each "||", so it is still called
                // after completed has become true.
                bool completed = false;

                // fetch handles for each method to call.
                for (int ii = 0; ii < request.MethodsToCall.Count; ii++)
                {
                    MethodHandle methodHandle = null;
                    // A bad status here fails only this operation; the loop goes on with the next
                    // method.
                    StatusCode status = RootNodeManager.GetMethodHandle(context, request.MethodsToCall[ii].ObjectId, request.MethodsToCall[ii].MethodId, out methodHandle);

                    if (StatusCode.IsBad(status))
                    {
                        // Locking data keeps the result list and the completion count consistent
                        // with OnCallComplete, which updates them under the same lock.
                        lock (data)
                        {
                            // Each loop branch appends exactly one entry, so Results[ii] always
                            // lines up with MethodsToCall[ii].
                            results.Add(new CallMethodResult() { StatusCode = status });

                            completed = data.OperationComplete() || completed;
                        }
                        continue;
                    }

                    // find the method transaction.
                    TransactionHandle transaction = null;

                    // One transaction is opened per method manager and reused. For example, three
                    // methods where two belong to manager A and one to manager B produce two
                    // transactions, with A's created on its first method.
                    if (!transactions.TryGetValue(methodHandle.MethodManager, out transaction))
                    {
                        // create a new transaction.
                        status = methodHandle.MethodManager.BeginCallTransaction(context, (uint)request.MethodsToCall.Count, OnCallComplete, data, out transaction);

                        // When the transaction cannot be created, nothing is added to the
                        // dictionary, so a later method on the same manager tries to create it
                        // again.
                        if (StatusCode.IsBad(status))
                        {
                            lock (data)
                            {
                                results.Add(new CallMethodResult() { StatusCode = status });

                                completed = data.OperationComplete() || completed;
                            }
                            continue;
                        }

                        transactions.Add(methodHandle.MethodManager, transaction);
                    }

                    // add operation handle.
                    handles.Add(new MethodOperationHandle(methodHandle)
                    {
                        Index = ii,
                        Transaction = transaction,
                    });

                    // This null placeholder keeps the index aligned until the method's result
                    // arrives; EndCall replaces any placeholder still null with BadTimeout.
                    results.Add(null);
                }

                // call methods.
                if (handles.Count > 0)
                {
                    // Methods are started only after every handle has been resolved and every
                    // transaction opened.
                    for (int ii = 0; ii < handles.Count; ii++)
                    {
                        MethodOperationHandle handle = handles[ii];

                        // handle.Index is used because handles skips failed operations; if method
                        // 0 failed lookup, handles[0].Index is 1.
                        StatusCode status = handle.MethodManager.BeginCall(handle, request.MethodsToCall[handle.Index].InputArguments);

                        if (StatusCode.IsBad(status))
                        {
                            lock (data)
                            {
                                // Overwrites the null placeholder at the request position, so no
                                // extra entry is added.
                                results[handle.Index] = new CallMethodResult() { StatusCode = status };

                                completed = data.OperationComplete() || completed;
                            }
                        }
                    }
                }

                // finish method transactions.
                foreach (KeyValuePair<IMethodManager, TransactionHandle> transaction in transactions)
                {
                    // Each transaction created above is finished exactly once, after all of its
                    // BeginCall calls have been issued.
                    transaction.Key.FinishCallTransaction(transaction.Value);
                }

                // update the request if it completed synchronously.
                if (completed)
                {
                    // completed is true only when this thread reported the last operation, for
                    // example when every lookup failed. If a callback reports it instead, that
                    // callback calls EndCall and this branch is skipped.
                    EndCall(data, false);
                }
            }
            finally
            {
                // trace call.
                if (TraceServerModule.IncludeInterfaceCall)
                {
                    TraceServerModule.InterfaceCall("<= ServerManager.BeginCall");
                }
            }
        }

        /// <summary>
        /// Called when a method execution completes.
        /// </summary>
        private void OnCallComplete(MethodOperationHandle handle, object userData, CallMethodResult result, bool doNotBlockThread)
        {
            // trace call.
            if (TraceServerModule.IncludeProgramFlow)
            {
                TraceServerModule.ProgramFlow("=> ServerManager.OnCallComplete");
            }

            // process results.
            try
            {
                // extract request data.
                CallAsyncRequestData data = userData as CallAsyncRequestData;

                // sequence access to the operation.
                bool completed = false;

                // Same lock as BeginCall, so a callback and the request thread cannot update
                // Results or the completion count at the same time.
                lock (data)
                {
                    // handle.Index maps the result back to its position in MethodsToCall.
                    data.Results[handle.Index] = result;

                    completed = data.OperationComplete() || completed;
                }

                // update the request if it completed synchronously.
                if (completed)
                {
                    // Only the caller whose OperationComplete reported completion proceeds, and it
                    // passes on the doNotBlockThread flag it was given.
                    EndCall(data, doNotBlockThread);
                }
            }
            catch (Exception e)
            {
                // Exceptions are logged and not rethrown, so they do not reach the method manager
                // that invoked this callback.
                TraceServerModule.Error(e, "Unexpected error processing OnCallComplete.");
            }
            finally
            {
                // trace call.
                if (TraceServerModule.IncludeProgramFlow)
                {
                    TraceServerModule.ProgramFlow("<= ServerManager.OnCallComplete");
                }
            }
        }

        /// <summary>
        /// Called when a asynchronous call completes.
        /// </summary>
        private void EndCall(CallAsyncRequestData data, bool doNotBlockThread)
        {
            // trace call.
            if (TraceServerModule.IncludeInterfaceCall)
            {
                TraceServerModule.InterfaceCall("=> ServerManager.EndCall");
            }

            // process request.
            try
            {
                // trace call.
                if (TraceServerModule.IncludeInterfaceCall)
                {
                    TraceServerModule.InterfaceCall("CallResults={0}", new Variant(new List<StatusCode>(data.Results.Select(i => i.StatusCode))));
                    TraceServerModule.InterfaceCall("OutputArguments.Count={0}", new Variant(new List<int>(data.Results.Select(i => i.OutputArguments.Count))));
                }

                // check request has already terminated.
                if (data.Context.OperationStatus == StatusCodes.BadRequestCancelledByRequest)
                {
                    // A cancelled request gets no response or completion call from this method.
                    return;
                }

                // check results and build a diagnostics list in case something goes wrong.
                bool invalidItems = false;

                // One pass fills missing results, translates argument diagnostics and checks for
                // status diagnostics.
                for (int ii = 0; ii < data.Results.Count; ii++)
                {
                    // ensure every entry has a result.
                    if (data.Results[ii] == null)
                    {
                        // A null entry means the operation never reported a result before EndCall
                        // ran; BadTimeout gives every request position a result.
                        data.Results[ii] = new CallMethodResult()
                        {
                            StatusCode = StatusCodes.BadTimeout
                        };
                    }

                    // translate input argument diagnostics.
                    if (data.Results[ii].InputArgumentResults != null)
                    {
                        // Per-argument status codes are turned into a matching list of diagnostic
                        // infos for that method.
                        data.Results[ii].InputArgumentDiagnosticInfos = CreateDiagnostics(data.Context, data.Results[ii].InputArgumentResults);
                    }

                    // always check to see if a diagnostic is present.
                    if (data.Results[ii].StatusCode.Diagnostics != null)
                    {
                        // Unlike EndWrite, diagnostics here are triggered by a status code that
                        // carries diagnostics rather than by a bad status, and DiagnosticsMasks is
                        // not checked in this method.
                        invalidItems = true;
                    }
                }
                
                if (invalidItems)
                {
                    // One diagnostic is built per result from its status code, in result order.
                    data.DiagnosticInfos = CreateDiagnostics(data.Context, new List<StatusCode>(data.Results.Select(c => c.StatusCode)));
                }

                // return response.
                CallResponse response = new CallResponse()
                {
                    Results = data.Results,
                    DiagnosticInfos = data.DiagnosticInfos
                };

                data.Incoming.Response = response;

                // The response is attached before completion is signalled, with the caller's
                // doNotBlockThread flag.
                OnAsyncRequestComplete(data.Context, data.Incoming, doNotBlockThread);
            }
            catch (Exception e)
            {
                // Failures while building the response are routed to OnAsyncRequestError rather
                // than thrown.
                OnAsyncRequestError(data.Context, data.Incoming, doNotBlockThread, e);
            }
            finally
            {
                // trace call.
                if (TraceServerModule.IncludeInterfaceCall)
                {
                    TraceServerModule.InterfaceCall("<= ServerManager.EndCall");
                }
            }
        }
        #endregion

        #region HistoryRead
        /// <summary>
        /// Called by the end to read historical data or events.
        /// </summary>
        private void BeginHistoryRead(RequestContext context)
        {
            // trace call.
            if (TraceServerModule.IncludeInterfaceCall)
            {
                TraceServerModule.InterfaceCall("=> ServerManager.BeginHistoryRead");
            }

            // process request.
            try
            {
                // validate arguments.
                IEndpointIncomingRequest incoming = context.Incoming;

                // As in BeginCall, exceptions in this method propagate to the caller after the
                // exit trace.
                HistoryReadRequest request = (HistoryReadRequest)incoming.Request;

                if (request.NodesToRead == null || request.NodesToRead.Count == 0)
                {
                    throw new StatusException(StatusCodes.BadNothingToDo);
                }

                // trace call.
                if (TraceServerModule.IncludeInterfaceCall)
                {
                    TraceServerModule.InterfaceCall("NodesToRead.Count={0}", request.NodesToRead.Count);
                    TraceServerModule.InterfaceCall("NodeIds={0}", new Variant(new List<NodeId>(request.NodesToRead.Select(i => i.NodeId).Distinct())));
                }

                // details may be null; the checks below treat null as no details supplied.
                HistoryReadDetails details = ExtensionObject.GetObject<HistoryReadDetails>(request.HistoryReadDetails);

                // Details are required only for a fresh read. When releasing continuation points,
                // or when every node carries a continuation point, missing or invalid details are
                // accepted. With ReleaseContinuationPoints false and one node lacking a
                // continuation point, invalid details give BadHistoryOperationInvalid.
                if ((request.ReleaseContinuationPoints || AllNodesToReadHaveContinuationPoint(request.NodesToRead)) == false)
                {
                    if (details == null || !details.IsValid())
                    {
                        throw new StatusException(StatusCodes.BadHistoryOperationInvalid);
                    }
                }

                // translate type.
                TransactionType transactionType = TransactionType.Unknown;

                // The kind of read is chosen from the numeric identifier of the details' TypeId;
                // the data type id and both default encoding ids are accepted. Null details or a
                // non-uint identifier yield null and leave the type as Unknown.
                switch (details?.TypeId.Identifier as uint?)
                {
                    case null: { break; }

                    case DataTypes.ReadRawModifiedDetails:
                    case ObjectIds.ReadRawModifiedDetails_Encoding_DefaultXml:
                    case ObjectIds.ReadRawModifiedDetails_Encoding_DefaultBinary:
                    { 
                        transactionType = TransactionType.HistoryReadRaw;
                        break;
                    }

                    case DataTypes.ReadProcessedDetails:
                    case ObjectIds.ReadProcessedDetails_Encoding_DefaultXml:
                    case ObjectIds.ReadProcessedDetails_Encoding_DefaultBinary:
                    {
                        transactionType = TransactionType.HistoryReadProcessed;
                        break;
                    }

                    case DataTypes.ReadAtTimeDetails:
                    case ObjectIds.ReadAtTimeDetails_Encoding_DefaultXml:
                    case ObjectIds.ReadAtTimeDetails_Encoding_DefaultBinary:
                    {
                        transactionType = TransactionType.HistoryReadAtTime;
                        break;
                    }

                    case DataTypes.ReadEventDetails:
                    case ObjectIds.ReadEventDetails_Encoding_DefaultXml:
                    case ObjectIds.ReadEventDetails_Encoding_DefaultBinary:
                    {
                        transactionType = TransactionType.HistoryReadEvents;
                        break;
                    }
                }

                // Unrecognised details are rejected, but null details (a continuation or release
                // request) continue with type Unknown.
                if (transactionType == TransactionType.Unknown && details != null)
                {
                    throw new StatusException(StatusCodes.BadHistoryOperationUnsupported);
                }

                // handle data access case.
                if (transactionType != TransactionType.HistoryReadEvents)
                {
                    // Every type other than events, including Unknown, takes the data path.
                    BeginHistoryReadData(context, incoming, request, details, transactionType);
                    return;
                }

                // handle event history case.
                BeginHistoryReadEvent(context, incoming, request, details, transactionType);
            }
            finally
            {
                // trace call.
                if (TraceServerModule.IncludeInterfaceCall)
                {
                    TraceServerModule.InterfaceCall("<= ServerManager.BeginHistoryRead");
                }
            }
        }

        /// <summary>
        /// Called by the end to read historical data or events.
        /// </summary>
        private void BeginHistoryReadData(
            RequestContext context, 
            IEndpointIncomingRequest incoming, 
            HistoryReadRequest request, 
            HistoryReadDetails details, 
            TransactionType transactionType)
        {
            // validate timestamps to return.
            if (request.TimestampsToReturn < TimestampsToReturn.Source || request.TimestampsToReturn > TimestampsToReturn.Both)
            {
                // The valid range runs from Source to Both, so a value outside that range still
                // passes here when every node carries a continuation point.
                if (AllNodesToReadHaveContinuationPoint(request.NodesToRead) == false)
                {
                    // return bad status code for the original request. 
                    // return good status code if all nodes to read have a continuation point, since the verification will be done later in transaction.
                    throw new StatusException(StatusCodes.BadTimestampsToReturnInvalid);
                }
            }

            // verify request size.
            if (request.NodesToRead.Count > m_sessionLimits.MaxNodesPerHistoryDataRead)
            {
                // The whole request fails when it exceeds the session's history data read limit.
                throw new StatusException(StatusCodes.BadTooManyOperations);
            }

            // validate processing details.
            if (transactionType == TransactionType.HistoryReadProcessed && details is ReadProcessedDetails)
            {
                // A processed read needs one aggregate per node; three nodes with two aggregate
                // types give BadAggregateListMismatch.
                ReadProcessedDetails processed = details as ReadProcessedDetails;

                if (request.NodesToRead.Count != processed.AggregateType.Count)
                {
                    throw new StatusException(StatusCodes.BadAggregateListMismatch);
                }
            }

            // allocate the list of results.
            HistoryReadResultCollection results = new HistoryReadResultCollection(request.NodesToRead.Count);

            // create operation handles.
            List<HistoryDataOperationHandle> handles = new List<HistoryDataOperationHandle>(request.NodesToRead.Count);

            // create history transactions.
            Dictionary<IHistoryReadDataManager, HistoryDataTransactionHandle> transactions = new Dictionary<IHistoryReadDataManager, HistoryDataTransactionHandle>();

            // Shared with the OnHistoryReadDataComplete callbacks in the same way
            // CallAsyncRequestData is shared in BeginCall.
            HistoryReadAsyncRequestData data = new HistoryReadAsyncRequestData()
            {
                Context = context,
                Incoming = incoming,
                Request = request,
                Results = results,
                OperationCount = request.NodesToRead.Count,
            };

            // As in BeginCall, OperationComplete stays on the left so it is called for every
            // finished operation.
            bool completed = false;

            // fetch handles for each node to release or read.
            for (int ii = 0; ii < request.NodesToRead.Count; ii++)
            {
                // release continuation points.
                if (request.ReleaseContinuationPoints)
                {
                    // restore and dispose the continuation point.
                    HistoryContinuationPoint continuationPoint = context.Session.RestoreHistoryContinuationPoint(request.NodesToRead[ii].ContinuationPoint);

                    // if continuation point is missing return an error.
                    if (continuationPoint == null)
                    {
                        // Releasing is handled entirely in the session without any read manager; a
                        // continuation point the session cannot restore gives
                        // BadContinuationPointInvalid for that node.
                        results.Add(new HistoryReadResult() { StatusCode = StatusCodes.BadContinuationPointInvalid });
                    }
                    // otherwise dispose the continuation point and return a good status code.
                    else
                    {
                        // A restored continuation point is disposed at once, so releasing only
                        // frees it and returns Good.
                        continuationPoint.Dispose();
                        results.Add(new HistoryReadResult() { StatusCode = StatusCodes.Good });
                    }

                    // Release operations finish immediately. When every node is a release, no
                    // handles or transactions exist and the last release sets completed, so
                    // EndHistoryRead runs synchronously below.
                    completed = data.OperationComplete() || completed;
                    continue;
                }

                // find the node handle.
                HistoryDataHandle dataHandle = null;
                // A bad lookup status fails only this node, and one result entry is still appended
                // to keep indexes aligned.
                StatusCode status = RootNodeManager.GetHistoryDataHandle(context, request.NodesToRead[ii].NodeId, out dataHandle);

                if (StatusCode.IsBad(status))
                {
                    results.Add(new HistoryReadResult() { StatusCode = status });
                    completed = data.OperationComplete() || completed;
                    continue;
                }

                // find the transaction.
                HistoryDataTransactionHandle transaction = null;

                // One transaction per read manager carries the shared timestamps, read type,
                // details, callback and request data for all of that manager's nodes.
                if (!transactions.TryGetValue(dataHandle.ReadManager, out transaction))
                {
                    // create a new transaction.
                    status = dataHandle.ReadManager.BeginHistoryReadDataTransaction(
                        context,
                        (uint)request.NodesToRead.Count,
                        request.TimestampsToReturn,
                        transactionType,
                        details,
                        OnHistoryReadDataComplete,
                        data,
                        out transaction);

                    if (StatusCode.IsBad(status))
                    {
                        // A failed transaction is not stored, so the next node on the same manager
                        // tries again.
                        results.Add(new HistoryReadResult() { StatusCode = status });
                        completed = data.OperationComplete() || completed;
                        continue;
                    }

                    transactions.Add(dataHandle.ReadManager, transaction);
                }

                // add operation handle.
                handles.Add(new HistoryDataOperationHandle(dataHandle)
                {
                    Index = ii,
                    Transaction = transaction,
                });

                // This placeholder is overwritten by the callback or by the failure branch below.
                results.Add(null);
            }

            // read history.
            if (handles.Count > 0)
            {
                for (int ii = 0; ii < handles.Count; ii++)
                {
                    HistoryDataOperationHandle handle = handles[ii];

                    // The default covers any read type without a case below: with Unknown (null
                    // details and no release), each resolved node ends up with BadNotSupported.
                    StatusCode status = StatusCodes.BadNotSupported;

                    switch (transactionType)
                    {
                        case TransactionType.HistoryReadRaw:
                        {
                            // handles[ii] and handle are the same object; the node to read is
                            // taken at the original request index.
                            status = handle.ReadManager.BeginHistoryReadRaw(handles[ii], request.NodesToRead[handle.Index]);
                            break;
                        }

                        case TransactionType.HistoryReadProcessed:
                        {
                            status = handle.ReadManager.BeginHistoryReadProcessed(handles[ii], request.NodesToRead[handle.Index]);
                            break;
                        }

                        case TransactionType.HistoryReadAtTime:
                        {
                            status = handle.ReadManager.BeginHistoryReadAtTime(handles[ii], request.NodesToRead[handle.Index]);
                            break;
                        }
                    }

                    if (StatusCode.IsBad(status))
                    {
                        lock (data)
                        {
                            // Overwrites the placeholder under the same lock the completion
                            // callback uses.
                            results[handle.Index] = new HistoryReadResult() { StatusCode = status };
                            completed = data.OperationComplete() || completed;
                        }
                    }
                }
            }

            // finish history transactions.
            foreach (KeyValuePair<IHistoryReadDataManager, HistoryDataTransactionHandle> transaction in transactions)
            {
                // Each read transaction is finished once, after all of its nodes have been
                // started.
                transaction.Key.FinishHistoryReadDataTransaction(transaction.Value);
            }

            // update the request if it completed synchronously.
            if (completed)
            {
                // Runs only when this thread reported the last operation; otherwise the callback
                // that reports it is responsible for ending the request.
                EndHistoryRead(data, false);
            }
        }
        #endregion
    }
}
