/*
 * Handles the node registration, cancel, read and write services for the server. RegisterNodes and
 * UnregisterNodes work directly against the session. Cancel fails matching pending requests with
 * BadRequestCancelledByClient. Read and write follow the same pipeline: validate the request,
 * resolve every item through RootNodeManager, open one data transaction per IIOManager, start each
 * item, then finish every transaction. Results are shared with asynchronous callbacks through a
 * request-data object that counts finished items, and whichever caller sees OperationComplete
 * return true builds the response through EndRead or EndWrite.
 */
#region Using Directives

using System;
using System.Collections.Generic;
using System.Linq;

using NormeTra.UaBase;

#endregion

namespace NormeTra.UaServer
{
    /// <summary>
    /// The default serverManager.
    /// </summary>
    public partial class ServerManager :
        SessionServerBase,
        IServerMethods,
        IServerConfigurationMethods,       
        Model.ITraceObjectMethods
    {
        #region Private Methods

        /// <summary>
        /// Processes the RegisterNodes request.
        /// </summary>
        /// <param name="context">The context.</param>
        private void RegisterNodes(
            RequestContext context)
        {
            // The flag is checked before each trace call so the message arguments are not built
            // when interface tracing is off.
            if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall)
            {
                TraceBase<TraceServerModuleInfo>.InterfaceCall("=> ServerManager.RegisterNodes");
            }

            IEndpointIncomingRequest incoming = context.Incoming;

            RegisterNodesRequest request = (RegisterNodesRequest)incoming.Request;

            // These checks run before the try block, so a rejected request throws without writing
            // the exit trace in the finally.
            if (request.NodesToRegister == null || request.NodesToRegister.Count == 0)
            {
                throw new StatusException(StatusCodes.BadNothingToDo);
            }

            // The whole request is rejected rather than truncated; with a limit of 1000, a request
            // for 1001 ids fails with BadTooManyOperations and nothing is registered.
            if (request.NodesToRegister.Count > m_sessionLimits.MaxNodesPerRegisterNodes)
            {
                throw new StatusException(StatusCodes.BadTooManyOperations);
            }

            if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall)
            {
                TraceBase<TraceServerModuleInfo>.InterfaceCall("NodesToRegister.Count={0}", request.NodesToRegister.Count);
                // Distinct only affects the trace output; duplicate ids in the request are still
                // processed one by one by the loop below.
                TraceBase<TraceServerModuleInfo>.InterfaceCall("NodeIds={0}", new Variant(request.NodesToRegister.Distinct()));
            }

            NodeIdCollection registeredNodeIds = null;

            try
            {
                registeredNodeIds = new NodeIdCollection();

                // The loop adds exactly one output per input, so RegisteredNodeIds stays
                // index-aligned with NodesToRegister.
                for (int ii = 0; ii < request.NodesToRegister.Count; ii++)
                {
                    // A null id is echoed back unchanged and nothing is registered in the session
                    // for it.
                    if (NodeId.IsNull(request.NodesToRegister[ii]))
                    {
                        registeredNodeIds.Add(request.NodesToRegister[ii]);
                        continue;
                    }

                    BrowseHandle handle = null;

                    // A node that cannot be resolved does not fail the request; its id is returned
                    // as it was sent and no registration is created.
                    if (RootNodeManager.GetBrowseHandle(context, null, request.NodesToRegister[ii], out handle).IsBad())
                    {
                        registeredNodeIds.Add(request.NodesToRegister[ii]);
                        continue;
                    }

                    // The browse handle found above is stored on the registration object the
                    // session returns. The id sent back to the client is that object's
                    // RegisteredNodeId, not the requested id.
                    var registeredNodeId = context.Session.RegisterNode(request.NodesToRegister[ii]);
                    registeredNodeId.BrowseHandle = handle;

                    registeredNodeIds.Add(registeredNodeId.RegisteredNodeId);
                }

                var response = new RegisterNodesResponse()
                {
                    RegisteredNodeIds = registeredNodeIds
                };

                // The response is attached to incoming before OnAsyncRequestComplete is called
                // with it; false for doNotBlockThread is passed because this runs on the request's
                // own thread.
                incoming.Response = response;

                OnAsyncRequestComplete(context, incoming, false);
            }
            finally
            {
                if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall)
                {
                    TraceBase<TraceServerModuleInfo>.InterfaceCall("<= ServerManager.RegisterNodes");
                }
            }
        }

        /// <summary>
        /// Processes the UnregisterNodes request.
        /// </summary>
        /// <param name="context">The context.</param>
        private void UnregisterNodes(
            RequestContext context)
        {
            if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall)
            {
                TraceBase<TraceServerModuleInfo>.InterfaceCall("=> ServerManager.UnregisterNodes");
            }

            IEndpointIncomingRequest incoming = context.Incoming;

            UnregisterNodesRequest request = (UnregisterNodesRequest)incoming.Request;

            try
            {
                // Unlike RegisterNodes, validation here is inside the try, so the exit trace is
                // written even on rejection, and no per-request count limit is checked.
                if (request.NodesToUnregister == null || request.NodesToUnregister.Count == 0)
                {
                    throw new StatusException(StatusCodes.BadNothingToDo);
                }

                if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall)
                {
                    TraceBase<TraceServerModuleInfo>.InterfaceCall("NodesToUnregister.Count={0}", request.NodesToUnregister.Count);
                    TraceBase<TraceServerModuleInfo>.InterfaceCall("NodeIds={0}", new Variant(request.NodesToUnregister.Distinct()));
                }

                for (int ii = 0; ii < request.NodesToUnregister.Count; ii++)
                {
                    // Each id is passed to the session as given; the response carries no per-item
                    // results, so an id that was never registered produces no status.
                    context.Session.UnregisterNode(request.NodesToUnregister[ii]);
                }

                var response = new UnregisterNodesResponse();

                incoming.Response = response;

                OnAsyncRequestComplete(context, incoming, false);
            }
            finally
            {
                if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall)
                {
                    TraceBase<TraceServerModuleInfo>.InterfaceCall("<= ServerManager.UnregisterNodes");
                }
            }
        }
        #endregion

        #region IServerMethods Members
        /// <see cref="SessionServerBase.Cancel(SecureChannelContext,RequestHeader,UInt32,out UInt32)" />
        public override ResponseHeader Cancel(
           SecureChannelContext  channelContext,
           RequestHeader        requestHeader,
           uint                  requestHandle,
           out uint             cancelCount)
        {
            // The out parameter is assigned first so every return path, including the error path,
            // reports a defined count.
            cancelCount = 0;

            if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall)
            {
                TraceBase<TraceServerModuleInfo>.InterfaceCall("=> ServerManager.Cancel");
                TraceBase<TraceServerModuleInfo>.InterfaceCall("RequestHandle={0}", requestHandle);
            }

            RequestContext context = CreateRequestContext(requestHeader, null, ServiceType.Cancel, channelContext);

            try
            {
                // cancel the request.
                var canceledRequests = context.Session.CancelRequests(requestHandle);

                // return error for any canceled requests.
                foreach (var canceledRequest in canceledRequests)
                {
                    // Each pending request the session cancels gets its own error response with
                    // BadRequestCancelledByClient. If two pending requests match requestHandle,
                    // cancelCount ends at 2.
                    OnAsyncRequestError(canceledRequest, canceledRequest.Incoming, false, new StatusException(StatusCodes.BadRequestCancelledByClient));
                    cancelCount++;
                }

                // The Cancel call itself succeeds even when nothing matched, returning a normal
                // header with cancelCount 0.
                return OnRequestComplete(context);
            }
            catch (Exception serviceError)
            {
                // Any exception, such as a failure inside the session, is turned into an error
                // response header instead of propagating to the caller.
                return OnRequestError(context, serviceError);
            }
            finally
            {
                if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall)
                {
                    TraceBase<TraceServerModuleInfo>.InterfaceCall("<= ServerManager.Cancel");
                }
            }
        }

        /// <summary>
        /// Processes the Read request.
        /// </summary>
        /// <param name="context">The context.</param>
        private void BeginRead(
            RequestContext context)
        {
            if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall)
            {
                TraceBase<TraceServerModuleInfo>.InterfaceCall("=> ServerManager.BeginRead");
            }

            try
            {
                IEndpointIncomingRequest incoming = context.Incoming;

                ReadRequest request = (ReadRequest)incoming.Request;

                // Checks run in a fixed order, so a request that is both empty and has a negative
                // MaxAge reports BadNothingToDo.
                if (request.NodesToRead == null || request.NodesToRead.Count == 0)
                {
                    throw new StatusException(StatusCodes.BadNothingToDo);
                }

                if (request.MaxAge < 0)
                {
                    throw new StatusException(StatusCodes.BadMaxAgeInvalid);
                }

                // The valid range is the span from Source to Neither, so any value outside it is
                // rejected before any node is touched.
                if (request.TimestampsToReturn < TimestampsToReturn.Source || request.TimestampsToReturn > TimestampsToReturn.Neither)
                {
                    throw new StatusException(StatusCodes.BadTimestampsToReturnInvalid);
                }

                if (request.NodesToRead.Count > m_sessionLimits.MaxNodesPerRead)
                {
                    throw new StatusException(StatusCodes.BadTooManyOperations);
                }

                if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall)
                {
                    TraceBase<TraceServerModuleInfo>.InterfaceCall("NodesToRead.Count={0}", request.NodesToRead.Count);
                    // Only distinct node ids are traced; the attribute ids are not included.
                    TraceBase<TraceServerModuleInfo>.InterfaceCall("NodeIds={0}", new Variant(new List<NodeId>(request.NodesToRead.Select(i => i.NodeId).Distinct())));
                }

                // create results collection.
                DataValueCollection results = new DataValueCollection(request.NodesToRead.Count);

                // attributes awaiting to be started.
                List<NodeAttributeOperationHandle> operations = new List<NodeAttributeOperationHandle>(request.NodesToRead.Count);

                // transaction for each manager.
                Dictionary<IIOManager, TransactionHandle> transactions = new Dictionary<IIOManager, TransactionHandle>();

                // save the request as asynchronous data.
                ReadAsyncRequestData requestData = new ReadAsyncRequestData()
                {
                    Context = context,
                    Incoming = incoming,
                    Request = request,
                    Results = results,
                    OperationCount = request.NodesToRead.Count
                };

                // Combined with |=, so once any completion call returns true the flag stays true
                // for the rest of this method.
                bool operationCompleted = false;

                // check the range of each requested node id attribute value.
                for (int ii = 0; ii < request.NodesToRead.Count; ii++)
                {
                    // find the attribute handle.
                    NodeAttributeHandle attributeHandle = null;
                    // Resolves the node and attribute together; a failure is recorded as a
                    // DataValue carrying that status at this index and counted as finished
                    // immediately.
                    StatusCode error = RootNodeManager.GetNodeHandle(context, request.NodesToRead[ii].NodeId, request.NodesToRead[ii].AttributeId, out attributeHandle);

                    if (StatusCode.IsBad(error))
                    {
                        results.Add(new DataValue(error));
                        operationCompleted |= requestData.OperationComplete();
                        continue;
                    }

                    // look for existing transaction.
                    TransactionHandle transaction = null;

                    // Items served by the same IIOManager share one transaction. For example, five
                    // items with three on manager A and two on manager B lead to two
                    // BeginDataTransaction calls and two FinishDataTransaction calls.
                    if (!transactions.TryGetValue(attributeHandle.IOManager, out transaction))
                    {
                        // begin the data transaction.
                        error = attributeHandle.IOManager.BeginDataTransaction(
                            context,
                            (uint)request.NodesToRead.Count,
                            request.MaxAge,
                            request.TimestampsToReturn,
                            TransactionType.Read,
                            OnReadComplete,
                            requestData,
                            out transaction);

                        // Nothing is added to the dictionary on failure, so the next item for the
                        // same manager tries to open a transaction again.
                        if (StatusCode.IsBad(error))
                        {
                            results.Add(new DataValue(error));
                            operationCompleted |= requestData.OperationComplete();
                            continue;
                        }

                        transactions.Add(attributeHandle.IOManager, transaction);
                    }

                    // update transaction.
                    operations.Add(new NodeAttributeOperationHandle(attributeHandle)
                    {
                        Index = ii,
                        Transaction = transaction
                    });

                    // add placeholder to the results collection.
                    results.Add(null);
                }

                // initiate the read operations.
                if (operations.Count > 0)
                {
                    // Reads are started only after the first loop, so results already has an entry
                    // for every index before any callback can write into it.
                    for (int ii = 0; ii < operations.Count; ii++)
                    {
                        NodeAttributeOperationHandle handle = operations[ii];

                        StatusCode error = handle.IOManager.BeginRead(operations[ii], request.NodesToRead[handle.Index]);

                        if (StatusCode.IsBad(error))
                        {
                            // lock prevents asynchronous code from completing concurrently.
                            lock (requestData)
                            {
                                // The error replaces the null placeholder, and this operation is
                                // counted as finished because no callback will report it.
                                results[handle.Index] = new DataValue(error);
                                operationCompleted |= requestData.OperationComplete();
                            }
                        }
                    }
                }

                // finish completed transactions.
                foreach (var item in transactions)
                {
                    // Every transaction that was opened is finished, even if all of its items
                    // failed in BeginRead.
                    item.Key.FinishDataTransaction(item.Value);
                }

                // check if all I/O managers already completed the read.
                if (operationCompleted)
                {
                    // EndRead runs here only if this thread saw the final completion; otherwise
                    // the OnReadComplete call that finishes the last item runs it.
                    EndRead(requestData, false);
                }
            }
            finally
            {
                if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall)
                {
                    TraceBase<TraceServerModuleInfo>.InterfaceCall("<= ServerManager.BeginRead");
                }
            }
        }

        /// <summary>
        /// Called by an IIOManager for each read item with the requestData given to
        /// BeginDataTransaction. It stores the value at the item's index, applies the timestamp
        /// filter unless both timestamps are wanted, and counts the item as finished. Exceptions
        /// are logged and not rethrown, so a failure here does not propagate back into the I/O
        /// manager.
        /// </summary>
        private void OnReadComplete(
            NodeAttributeOperationHandle operationHandle,
            object userData,
            DataValue dataValue,
            bool doNotBlockThread)
        {
            try
            {
                ReadAsyncRequestData requestData = userData as ReadAsyncRequestData;

                bool operationCompleted = false;

                // lock prevents OnReadComplete() from modifying requestData while running in asynchronous thread.
                lock (requestData)
                {
                    requestData.Results[operationHandle.Index] = dataValue;

                    if (requestData.Request.TimestampsToReturn != TimestampsToReturn.Both)
                    {
                        dataValue.ApplyTimestampFilter(requestData.Request.TimestampsToReturn);
                    }

                    operationCompleted |= requestData.OperationComplete();
                }

                // EndRead is called after the lock is released, so building and sending the
                // response does not hold the lock other callbacks wait on.
                if (operationCompleted)
                {
                    // doNotBlockThread comes from the I/O manager and is passed on unchanged to
                    // response completion.
                    EndRead(requestData, doNotBlockThread);
                }
            }
            catch (Exception e)
            {
                TraceBase<TraceServerModuleInfo>.Error(e, "Unexpected error processing OnReadComplete.");
            }
        }

        private void EndRead(
            ReadAsyncRequestData data,
            bool doNotBlockThread)
        {
            if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall)
            {
                TraceBase<TraceServerModuleInfo>.InterfaceCall("=> ServerManager.EndRead");
            }

            try
            {
                if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall)
                {
                    TraceBase<TraceServerModuleInfo>.InterfaceCall("ReadResults={0}", new Variant(new List<StatusCode>(data.Results.Select(i => i.StatusCode))));
                }

                // check if the request failed.
                if (data.Context.OperationStatus == StatusCodes.BadRequestCancelledByClient)
                {
                    return;
                }

                bool diagnosticsRequired = false;

                // fill in any unknown errors.
                for (int ii = 0; ii < data.Results.Count; ii++)
                {
                    // A null entry means the item was started but never reported back, so it is
                    // reported as BadTimeout.
                    if (data.Results[ii] == null)
                    {
                        data.Results[ii] = new DataValue(StatusCodes.BadTimeout);
                    }

                    // Timestamps not requested are cleared: Source clears the server timestamp,
                    // Server clears the source timestamp, Neither clears both, and Both keeps
                    // both.
                    if (data.Request.TimestampsToReturn != TimestampsToReturn.Server && data.Request.TimestampsToReturn != TimestampsToReturn.Both)
                    {
                        data.Results[ii].ServerTimestamp = DateTime.MinValue;
                        data.Results[ii].ServerPicoseconds = 0;
                    }

                    if (data.Request.TimestampsToReturn != TimestampsToReturn.Source && data.Request.TimestampsToReturn != TimestampsToReturn.Both)
                    {
                        data.Results[ii].SourceTimestamp = DateTime.MinValue;
                        data.Results[ii].SourcePicoseconds = 0;
                    }

                    // One status with diagnostics is enough to build diagnostics for the whole
                    // response, keeping DiagnosticInfos aligned with Results.
                    if (data.Results[ii].StatusCode.Diagnostics != null)
                    {
                        diagnosticsRequired = true;
                    }
                }

                // create the diagnostics.
                if (diagnosticsRequired)
                {
                    // CreateDiagnostics receives the status codes in result order, one per
                    // requested item.
                    data.DiagnosticInfos = CreateDiagnostics(data.Context, data.Results.Select(c => c.StatusCode));
                }

                // create response.
                var response = new ReadResponse()
                {
                    Results = data.Results,
                    DiagnosticInfos = data.DiagnosticInfos
                };

                data.Incoming.Response = response;
                // completed.
                OnAsyncRequestComplete(data.Context, data.Incoming, doNotBlockThread);
            }
            catch (Exception serviceError)
            {
                // A failure while building the response is reported as an error for the whole
                // request, with the same doNotBlockThread value.
                OnAsyncRequestError(data.Context, data.Incoming, doNotBlockThread, serviceError);
            }
            finally
            {
                if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall)
                {
                    TraceBase<TraceServerModuleInfo>.InterfaceCall("<= ServerManager.EndRead");
                }
            }
        }

        /// <summary>
        /// Processes the Write request.
        /// </summary>
        /// <param name="context">The context.</param>
        private void BeginWrite(
            RequestContext context)
        {
            if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall)
            {
                TraceBase<TraceServerModuleInfo>.InterfaceCall("=> ServerManager.BeginWrite");
            }

            try
            {
                IEndpointIncomingRequest incoming = context.Incoming;

                WriteRequest request = (WriteRequest)incoming.Request;

                // Unlike reads, there is no MaxAge or timestamp validation; only emptiness and the
                // per-session write limit are checked.
                if (request.NodesToWrite == null || request.NodesToWrite.Count == 0)
                {
                    throw new StatusException(StatusCodes.BadNothingToDo);
                }

                if (request.NodesToWrite.Count > m_sessionLimits.MaxNodesPerWrite)
                {
                    throw new StatusException(StatusCodes.BadTooManyOperations);
                }

                if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall)
                {
                    TraceBase<TraceServerModuleInfo>.InterfaceCall("NodesToWrite.Count={0}", request.NodesToWrite.Count);
                    TraceBase<TraceServerModuleInfo>.InterfaceCall("NodeIds={0}", new Variant(new List<NodeId>(request.NodesToWrite.Select(i => i.NodeId).Distinct())));
                }

                // create results collection.
                StatusCodeCollection results = new StatusCodeCollection(request.NodesToWrite.Count);

                // transactions for writes to each manager.
                List<NodeAttributeOperationHandle> operations = new List<NodeAttributeOperationHandle>(request.NodesToWrite.Count);

                // transaction contexts for each item manager.
                Dictionary<IIOManager, TransactionHandle> transactions = new Dictionary<IIOManager, TransactionHandle>();

                // save the request as asynchronous data.
                WriteAsyncRequestData requestData = new WriteAsyncRequestData()
                {
                    Context = context,
                    Incoming = incoming,
                    Request = request,
                    Results = results,
                    OperationCount = request.NodesToWrite.Count
                };

                bool operationCompleted = false;

                // check the range of each requested node id attribute value.
                for (int ii = 0; ii < request.NodesToWrite.Count; ii++)
                {
                    // find the attribute handle.
                    NodeAttributeHandle attributeHandle = null;
                    // Same resolution as in BeginRead; an unresolved node or attribute yields that
                    // status at this index and is counted as finished at once.
                    StatusCode error = RootNodeManager.GetNodeHandle(context, request.NodesToWrite[ii].NodeId, request.NodesToWrite[ii].AttributeId, out attributeHandle);

                    if (StatusCode.IsBad(error))
                    {
                        results.Add(error);
                        operationCompleted |= requestData.OperationComplete();
                        continue;
                    }

                    // look for existing transaction.
                    TransactionHandle transaction = null;

                    if (!transactions.TryGetValue(attributeHandle.IOManager, out transaction))
                    {
                        // begin general data transaction.
                        error = attributeHandle.IOManager.BeginDataTransaction(
                            context,
                            (uint)request.NodesToWrite.Count,
                            0,
                            TimestampsToReturn.Neither,
                            TransactionType.Write,
                            OnWriteComplete,
                            requestData,
                            out transaction);

                        if (StatusCode.IsBad(error))
                        {
                            // As in BeginRead, a failed transaction is not cached, so the next
                            // item for the same manager retries opening one.
                            results.Add(error);
                            operationCompleted |= requestData.OperationComplete();
                            continue;
                        }

                        transactions.Add(attributeHandle.IOManager, transaction);
                    }

                    // update transaction.
                    operations.Add(new NodeAttributeOperationHandle(attributeHandle)
                    {
                        Index = ii,
                        Transaction = transaction
                    });

                    // add results to collection.
                    results.Add(StatusCodes.BadTimeout);
                }

                // initiate the write operations.
                if (operations.Count > 0)
                {
                    for (int ii = 0; ii < operations.Count; ii++)
                    {
                        NodeAttributeOperationHandle handle = operations[ii];

                        // Writes start only after every index has a result slot, matching the
                        // ordering used for reads.
                        StatusCode error = handle.IOManager.BeginWrite(operations[ii], request.NodesToWrite[handle.Index]);
                        if (StatusCode.IsBad(error))
                        {
                            // The lock is the same requestData object the callbacks lock, so a
                            // synchronous error cannot interleave with a concurrent
                            // OnWriteComplete.
                            lock (requestData)
                            {
                                results[handle.Index] = error;
                                operationCompleted |= requestData.OperationComplete();
                            }
                        }
                    }
                }

                // finish completed transactions.
                foreach (var item in transactions)
                {
                    // Every opened transaction is finished regardless of how many of its writes
                    // failed to start.
                    item.Key.FinishDataTransaction(item.Value);
                }

                // check if all I/O managers already completed the write.
                if (operationCompleted)
                {
                    // Only the caller that sees the last item finish calls EndWrite; otherwise the
                    // last OnWriteComplete does.
                    EndWrite(requestData, false);
                }
            }
            finally
            {
                if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall)
                {
                    TraceBase<TraceServerModuleInfo>.InterfaceCall("<= ServerManager.BeginWrite");
                }
            }
        }

        /// <summary>
        /// Called by an IIOManager for each write item; it stores the status at the item's index
        /// and counts it as finished under the requestData lock. This method is traced under
        /// program flow rather than interface calls, and exceptions are logged instead of
        /// propagated.
        /// </summary>
        private void OnWriteComplete(
            NodeAttributeOperationHandle operationHandle,
            object userData,
            StatusCode result,
            bool doNotBlockThread)
        {
            if (TraceBase<TraceServerModuleInfo>.IncludeProgramFlow)
            {
                TraceBase<TraceServerModuleInfo>.ProgramFlow("=> ServerManager.OnWriteComplete");
            }

            try
            {
                WriteAsyncRequestData requestData = userData as WriteAsyncRequestData;

                bool operationCompleted = false;

                // lock prevents OnWriteComplete() from modifying requestData while running in asynchronous thread.
                lock (requestData)
                {
                    requestData.Results[operationHandle.Index] = result;
                    operationCompleted |= requestData.OperationComplete();
                }

                // EndWrite runs outside the lock, passing on the I/O manager's doNotBlockThread
                // value.
                if (operationCompleted)
                {
                    EndWrite(requestData, doNotBlockThread);
                }
            }
            catch (Exception e)
            {
                TraceBase<TraceServerModuleInfo>.Error(e, "Unexpected error processing OnWriteComplete.");
            }
            finally
            {
                if (TraceBase<TraceServerModuleInfo>.IncludeProgramFlow)
                {
                    TraceBase<TraceServerModuleInfo>.ProgramFlow("<= ServerManager.OnWriteComplete");
                }
            }
        }
        #endregion
    }
}
