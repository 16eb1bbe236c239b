/*
 * Keeps event subscriptions for notifier nodes and serves history reads of raw, modified and
 * processed values. An event item's filter is checked through the server's filter manager, and the
 * item is then added to, changed in, or removed from the m_notifiers collection. A history read
 * starts with a transaction handle that stores the read details and timestamp choice. Each node is
 * then passed to a per-node Begin method, which checks access and loads any continuation point
 * before calling an overridable single-node read. If that read returns null, the node is queued on
 * the transaction, and FinishHistoryReadDataTransaction later sends the queue to a bulk overload
 * chosen by transaction type; otherwise the result goes straight to the transaction callback.
 */
#region Using Directives

using System;
using System.Collections.Generic;
using System.Linq;

using NormeTra.UaBase;

#endregion

#pragma warning disable 1591

namespace NormeTra.UaServer
{
    /// <summary>
    /// Manages Node provided by an UA server.
    /// </summary>
    public partial class BaseNodeManager : IDisposable, IObjectMappingManager, IUserAccessManager, IAdvancedNodeManager, IEventManagerEx, IEventManager, INotifierManagerCallback, IConditionMethods, IAlarmConditionMethods, IAcknowledgeableConditionMethods, IShelvedStateMachineMethods, IHistoryReadDataManager, IHistoryUpdateDataManager, IHistoryReadEventManager, IHistoryUpdateEventManager, IIOManager, IMethodManager, IModelManager, INodeAccessInfoFactory, INodeManagementManager, IDefinitionHelper, INodeManagerEx, INodeManager
    {
        #region IEventManager Members

        /// <summary>
        /// Starts monitoring if the notifier node for event notifications.
        /// </summary>
        protected virtual EventMonitoringResult StartEventMonitoring(
            RequestContext context,
            NotifierHandle notifierHandle,
            uint monitoredItemId,
            MonitoredItemCreateRequest settings,
            EventNotificationEventHandler callback)
        {
            // validate the monitoring request.
            EventMonitoringResult result = ValidateEventMonitoringRequest(context, notifierHandle, settings.ItemToMonitor, settings.RequestedParameters);

            // return immediately if monitored item is invalid.
            if (StatusCode.IsBad(result.StatusCode))
            {
                // Returning before the call that registers the item keeps a rejected request out
                // of m_notifiers, so a later modify or stop finds no entry for it; the result
                // still carries the status and filter result from validation.
                return result;
            }

            // save monitoring request.
            m_notifiers.AddMonitoredItem(context, notifierHandle.NodeId, new MonitoredItemHandle(notifierHandle, monitoredItemId), settings.MonitoringMode, settings.RequestedParameters, callback);

            // return result.
            return result;
        }

        /// <summary>
        /// Starts monitoring if the notifier node for event notifications.
        /// </summary>
        protected virtual void StartEventMonitoring(
            RequestContext context,
            TransactionHandle transaction,
            IList<NotifierOperationHandle> notifierHandles,
            IList<uint> monitoredItemIds,
            IList<MonitoredItemCreateRequest> settings,
            IList<EventNotificationEventHandler> callbacks)
        {
            // The cast requires an EventTransactionHandle and throws InvalidCastException for any
            // other handle type. Inside the loop, the handles given to the callback come from the
            // transaction's NotifierHandles, while the notifierHandles parameter only sets the
            // loop count, so both lists must have matching order and length.
            EventTransactionHandle bulkTransaction = (EventTransactionHandle)transaction;

            // do nothing by default.
            for (int ii = 0; ii < notifierHandles.Count; ii++)
            {
                // The default bulk path registers nothing: it reports BadNodeIdUnknown for every
                // notifier, and an override must provide real bulk handling.
                EventMonitoringResult result = new EventMonitoringResult();
                result.StatusCode = StatusCodes.BadNodeIdUnknown;
                ((StartEventMonitoringCompleteEventHandler)transaction.Callback).Invoke(bulkTransaction.NotifierHandles[ii], transaction.CallbackData, new MonitoredItemHandle(bulkTransaction.NotifierHandles[ii].NotifierHandle, monitoredItemIds[ii]), result, false);
            }
        }

        /// <summary>
        /// Validates the event monitoring request.
        /// </summary>
        protected EventMonitoringResult ValidateEventMonitoringRequest(
            RequestContext context,
            NotifierHandle notifierHandle,
            ReadValueId itemToMonitor,
            MonitoringParameters parameters)
        {
            // Client handle, queue size and discard policy are echoed from the request as
            // accepted, and the revised sampling interval is fixed at 0 for event items.
            EventMonitoringResult result = new EventMonitoringResult();
            result.ClientHandle = parameters.ClientHandle;
            result.RevisedQueueSize = parameters.QueueSize;
            result.DiscardOldest = parameters.DiscardOldest;
            result.RevisedSamplingInterval = 0;

            // A null result, meaning no EventFilter could be taken from the request's Filter, is
            // rejected below before the filter manager is called.
            EventFilter filter = ExtensionObject.GetObject<EventFilter>(parameters.Filter);

            if (filter == null)
            {
                result.StatusCode = StatusCodes.BadEventFilterInvalid;
                return result;
            }

            // filterResult is filled by the filter manager and is returned to the caller on both
            // the failure path and the success path.
            EventFilterResult filterResult = null;

            // The cast requires the request context to be a ServerContext; any other context type
            // throws here.
            StatusCode statusCode = Server.FilterManager.ValidateFilter((ServerContext)context, filter, out filterResult);

            // A bad status from the filter manager ends validation, and Filter and
            // SdkMustApplyFilter stay unset on the result.
            if (StatusCode.IsBad(statusCode))
            {
                result.StatusCode = statusCode;
                result.FilterResult = filterResult;
                return result;
            }

            // This method only validates. It hands the accepted filter and the SdkMustApplyFilter
            // flag back to the caller and applies nothing itself.
            result.Filter = filter;
            result.SdkMustApplyFilter = true;
            result.FilterResult = filterResult;
            
            return result;
        }

        /// <summary>
        /// Modifies monitored items of specified event notifier.
        /// </summary>
        protected virtual void FinishModifyEventMonitoringTransaction(TransactionHandle transaction)
        {
            // fetch parameters.
            EventTransactionHandle bulkTransaction = (EventTransactionHandle)transaction;

            // send batch of requests.
            ModifyEventMonitoring(transaction.Context, transaction, bulkTransaction.ItemHandles, bulkTransaction.GetList<MonitoredItemModifyRequest>());
        }

        /// <summary>
        /// Modifies monitored item of specified event notifier.
        /// </summary>
        protected virtual EventMonitoringResult ModifyEventMonitoring(
            RequestContext context,
            MonitoredItemOperationHandle itemHandle,
            MonitoredItemModifyRequest settings)
        {
            // Modify runs the same validation on the new parameters. The item-to-monitor argument
            // is null here because validation reads only the parameters and never that argument.
            EventMonitoringResult result = ValidateEventMonitoringRequest(context, itemHandle.NotifierHandle, null, settings.RequestedParameters);

            // On a bad status the entry already held in m_notifiers keeps its previous parameters,
            // because the update below is skipped.
            if (StatusCode.IsBad(result.StatusCode))
            {
                return result;
            }

            // The entry is located by the operation handle's NodeId and item handle, and only the
            // new monitoring parameters replace the old ones.
            m_notifiers.ModifyMonitoredItem(context, itemHandle.NodeId, itemHandle.ItemHandle, settings.RequestedParameters);

            return result;
        }

        /// <summary>
        /// Modifies monitored item of specified event notifier.
        /// </summary>
        protected virtual void ModifyEventMonitoring(
            RequestContext context,
            TransactionHandle transaction,
            IList<MonitoredItemOperationHandle> itemHandles,
            IList<MonitoredItemModifyRequest> settings)
        {
            // fetch parameters.
            EventTransactionHandle eventTransaction = (EventTransactionHandle)transaction;

            // do nothing by default.
            for (int ii = 0; ii < itemHandles.Count; ii++)
            {
                // The default bulk path changes nothing and reports BadMonitoredItemIdInvalid for
                // every item handle.
                EventMonitoringResult result = new EventMonitoringResult();
                result.StatusCode = StatusCodes.BadMonitoredItemIdInvalid;
                ((ModifyEventMonitoringCompleteEventHandler)transaction.Callback).Invoke(itemHandles[ii], transaction.CallbackData, result, false);
            }
        }

        /// <summary>
        /// Stops monitored items of specified event notifier.
        /// </summary>
        protected virtual void FinishStopEventMonitoringTransaction(TransactionHandle transaction)
        {
            // fetch parameters.
            EventTransactionHandle bulkTransaction = (EventTransactionHandle)transaction;

            // send batch of requests.
            StopEventMonitoring(transaction.Context, transaction, bulkTransaction.ItemHandles, bulkTransaction.GetList<MonitoredItemModifyRequest>());
        }

        /// <summary>
        /// Stops monitored items of specified event notifier.
        /// </summary>
        protected virtual StatusCode? StopEventMonitoring(RequestContext context, MonitoredItemOperationHandle itemHandle)
        {
            // Removal is keyed by the NodeId of the inner item handle, and the method returns Good
            // without checking whether an entry was actually removed.
            m_notifiers.RemoveMonitoredItem(context, itemHandle.ItemHandle.NodeId, itemHandle.ItemHandle);
            // The nullable return type allows overrides to return null, but this implementation
            // always returns Good.
            return StatusCodes.Good;
        }

        /// <summary>
        /// Stops monitored items of specified event notifier.
        /// </summary>
        protected virtual void StopEventMonitoring(
            RequestContext context,
            TransactionHandle transaction,
            IList<MonitoredItemOperationHandle> itemHandles,
            IList<MonitoredItemModifyRequest> settings)
        {
            // fetch parameters.
            EventTransactionHandle eventTransaction = (EventTransactionHandle)transaction;

            // do nothing by default.
            for (int ii = 0; ii < itemHandles.Count; ii++)
            {
                ((StopMonitoringCompleteEventHandler)transaction.Callback).Invoke(itemHandles[ii], transaction.CallbackData, StatusCodes.BadMonitoredItemIdInvalid, false);
            }
        }

        /// <summary>
        /// Sets modes of monitored items of specified event notifier.
        /// </summary>
        protected virtual void FinishSetEventMonitoringModeTransaction(TransactionHandle transaction)
        {
            // fetch parameters.
            EventTransactionHandle bulkTransaction = (EventTransactionHandle)transaction;

            // send batch of requests.
            SetEventMonitoringMode(transaction.Context, transaction, bulkTransaction.ItemHandles, bulkTransaction.GetList<MonitoringMode>());
        }

        /// <summary>
        /// Sets mode of the specified monitored item.
        /// </summary>
        protected virtual StatusCode? SetEventMonitoringMode(
            RequestContext context,
            MonitoredItemOperationHandle itemHandle,
            MonitoringMode monitoringMode)
        {
            // This call takes the node id from the item's notifier handle, not from the operation
            // handle itself, so that handle must be set.
            m_notifiers.SetMonitoringMode(context, itemHandle.ItemHandle.NotifierHandle.NodeId, itemHandle.ItemHandle, monitoringMode);

            // Good is returned without checking whether m_notifiers held the item.
            return StatusCodes.Good;
        }
        
        /// <summary>
        /// Sets modes of monitored items of specified event notifier.
        /// </summary>
        protected virtual void SetEventMonitoringMode(
            RequestContext context,
            TransactionHandle transaction,
            IList<MonitoredItemOperationHandle> itemHandles,
            IList<MonitoringMode> monitoringModes)
        {
            // fetch parameters.
            EventTransactionHandle eventTransaction = (EventTransactionHandle)transaction;

            // do nothing by default.
            for (int ii = 0; ii < itemHandles.Count; ii++)
            {
                ((SetMonitoringModeCompleteEventHandler)transaction.Callback).Invoke(itemHandles[ii], transaction.CallbackData, StatusCodes.BadMonitoredItemIdInvalid, false);
            }
        }
        #endregion

        #region Private Methods

        /// <summary>
        /// Adds configuration information associated with a notifier.
        /// </summary>
        /// <param name="notifierId">The notifier id.</param>
        /// <param name="parents">The parents.</param>
        protected void AddNotifier(NodeId notifierId, params NodeId[] parents)
        {
            // add notifier to collection.
            m_notifiers.AddNotifier(notifierId, parents);

            // notify parents that the children have changed.
            if (parents != null)
            {
                // A null params array is skipped by the guard above, so a notifier can be
                // registered without any parents.
                foreach (NodeId parent in parents)
                {
                    // Only parents outside this manager's NamespaceIndexes are passed to the root
                    // node manager, together with this manager. For example, a manager that owns
                    // namespace 2 and gets a parent in namespace 0 registers that parent there,
                    // while a parent in namespace 2 is added only to m_notifiers.
                    if (!NamespaceIndexes.Contains(parent.NamespaceIndex))
                    {
                        Server.RootNodeManager.AddNotifier(parent, this);
                    }
                }
            }
        }

        /// <summary>
        /// Returns true if the specified notifier monitors events for the source.
        /// </summary>
        /// <param name="notifierHandle">The notifier handle.</param>
        /// <param name="sourceId">The source id.</param>
        protected bool IsNotifierForSource(NotifierHandle notifierHandle, NodeId sourceId)
        {
            // Delegates entirely to the m_notifiers collection, which holds the notifier-to-parent
            // links recorded by AddNotifier.
            return m_notifiers.IsNotifierForSource(notifierHandle, sourceId);
        }
        #endregion

        #region IHistoryReadDataManager Members

        /// <summary>
        /// Begins an operation which reads historical raw or modifed values.
        /// </summary>
        public StatusCode BeginHistoryReadDataTransaction(
            RequestContext context,
            uint totalItemCountHint,
            TimestampsToReturn timestampsToReturn,
            TransactionType transactionType,
            HistoryReadDetails details,
            Delegate callback,
            object callbackData,
            out HistoryDataTransactionHandle handle)
        {
            // write program flow to trace.
            if (TraceBase<TraceServerInternalModuleInfo>.IncludeProgramFlow)
            {
                // The IncludeProgramFlow check skips building the trace message when program-flow
                // tracing is off.
                TraceBase<TraceServerInternalModuleInfo>.ProgramFlow("=> BaseNodeManager.BeginHistoryReadDataTransaction()");
            }

            // try/finally writes the matching exit trace even when the handle constructor throws.
            try
            {
                // begin transaction.
                handle = new HistoryDataTransactionHandle(context, transactionType, callback, callbackData);
                // These values are read later by the per-node Begin methods: Details and
                // TimestampsToReturn drive every read, and the item count is stored only as a
                // hint.
                handle.ExpectedItemCount = totalItemCountHint;
                handle.Details = details;
                handle.TimestampsToReturn = timestampsToReturn;

                // success.
                return StatusCodes.Good;
            }
            finally
            {
                if (TraceBase<TraceServerInternalModuleInfo>.IncludeProgramFlow)
                {
                    TraceBase<TraceServerInternalModuleInfo>.ProgramFlow("<= BaseNodeManager.BeginHistoryReadDataTransaction()");
                }
            }
        }

        /// <summary>
        /// Handles the finish history read data transaction.
        /// </summary>
        public void FinishHistoryReadDataTransaction(HistoryDataTransactionHandle transaction)
        {
            // write program flow to trace.
            if (TraceBase<TraceServerInternalModuleInfo>.IncludeProgramFlow)
            {
                TraceBase<TraceServerInternalModuleInfo>.ProgramFlow("=> BaseNodeManager.FinishHistoryReadDataTransaction()");
            }

            // The return statements inside the try still pass through the finally block, so the
            // exit trace is written on every path.
            try
            {
                // ignore empty lists.
                if (transaction.HistoryDataHandles.Count > 0)
                {
                    // Only nodes whose single-node read returned null are queued in
                    // HistoryDataHandles, together with their value and continuation point, so the
                    // three lists are parallel. An empty queue or an unlisted transaction type
                    // leads to no call at all.
                    if (transaction.TransactionType == TransactionType.HistoryReadRaw)
                    {
                        HistoryReadRaw(
                            transaction.Context, 
                            transaction, 
                            (ReadRawModifiedDetails)transaction.Details,
                            transaction.HistoryDataHandles,
                            transaction.GetList<HistoryReadValueId>(),
                            transaction.GetList<HistoryContinuationPoint>());

                        // Each branch returns after its bulk call, so only one bulk overload runs
                        // per transaction.
                        return;
                    }
                                
                    if (transaction.TransactionType == TransactionType.HistoryReadProcessed)
                    {
                        HistoryReadProcessed(
                            transaction.Context, 
                            transaction, 
                            (ReadProcessedDetails)transaction.Details,
                            transaction.HistoryDataHandles, 
                            transaction.GetList<HistoryReadValueId>(),
                            transaction.GetList<HistoryContinuationPoint>());
                        
                        // Processed reads send the queued nodes to the processed bulk overload
                        // with the details cast to ReadProcessedDetails; any other details type
                        // throws here.
                        return;
                    }

                    if (transaction.TransactionType == TransactionType.HistoryReadAtTime)
                    {
                        HistoryReadAtTime(
                            transaction.Context, 
                            transaction, 
                            (ReadAtTimeDetails)transaction.Details,
                            transaction.HistoryDataHandles, 
                            transaction.GetList<HistoryReadValueId>(),
                            transaction.GetList<HistoryContinuationPoint>());
                        
                        // At-time reads use the same queue lists but with ReadAtTimeDetails.
                        return;
                    }
                }
            }
            finally
            {
                if (TraceBase<TraceServerInternalModuleInfo>.IncludeProgramFlow)
                {
                    TraceBase<TraceServerInternalModuleInfo>.ProgramFlow("<= BaseNodeManager.FinishHistoryReadDataTransaction()");
                }
            }
        }
        
        /// <summary>
        /// Begins an operation which reads historic raw data.
        /// </summary>
        public StatusCode BeginHistoryReadRaw(
            HistoryDataOperationHandle operationHandle,
            HistoryReadValueId valueToRead)
        {
            // write program flow to trace.
            if (TraceBase<TraceServerInternalModuleInfo>.IncludeProgramFlow)
            {
                // The null-conditional operator is needed because this trace runs before
                // operationHandle is checked for null.
                TraceBase<TraceServerInternalModuleInfo>.ProgramFlow("=> BaseNodeManager.BeginHistoryReadData(NodeId={0})", operationHandle?.NodeId ?? NodeId.Null);
            }

            try
            {
                // validate arguments.
                if (operationHandle == null)
                {
                    // Argument errors are thrown, not returned, while access and continuation
                    // problems below come back as status codes.
                    throw new ArgumentNullException(nameof(operationHandle));
                }

                if (valueToRead == null)
                {
                    throw new ArgumentNullException(nameof(valueToRead));
                }

                // A handle created for another manager is rejected, because its node handle and
                // transaction belong to that manager.
                if (operationHandle.ReadManager != this)
                {
                    throw new ArgumentException("HistoryDataOperationHandle passed to wrong IHistoryReadDataManager", nameof(operationHandle));
                }

                // The pattern match binds transaction only when the handle carries a
                // HistoryDataTransactionHandle, and it also rejects a finished transaction or one
                // started for a different read type.
                if (operationHandle.Transaction is not HistoryDataTransactionHandle transaction || transaction.Done || transaction.TransactionType != TransactionType.HistoryReadRaw)
                {
                    throw new ArgumentException("Transaction for HistoryDataOperationHandle is not valid.", nameof(operationHandle));
                }

                // check user access rights.
                if (operationHandle.NodeHandle.UserAccessManager != null)
                {
                    // With no UserAccessManager on the node handle, no access check is made and
                    // the read goes ahead.
                    if (!operationHandle.NodeHandle.UserAccessManager.HasAccess(transaction.Context, operationHandle.NodeHandle, UserAccessMask.ReadDataHistory))
                    {
                        return StatusCodes.BadUserAccessDenied;
                    }
                }

                // A null continuation point marks a first request, so the single-node read starts
                // a new read.
                HistoryContinuationPoint continuationPoint = null;

                // load continuation point.
                if (!ByteString.IsNull(valueToRead.ContinuationPoint))
                {
                    // A non-null continuation ByteString must load back into a stored point; if it
                    // cannot, the node fails with BadContinuationPointInvalid before anything is
                    // read.
                    continuationPoint = LoadContinuationPoint(transaction.Context, valueToRead.ContinuationPoint);

                    if (continuationPoint == null)
                    {
                        return StatusCodes.BadContinuationPointInvalid;
                    }
                }

                // read value.
                HistoryReadResult result = HistoryReadRaw(
                    transaction.Context,
                    transaction.Details as ReadRawModifiedDetails,
                    operationHandle.NodeHandle,
                    transaction.TimestampsToReturn,
                    valueToRead.IndexRange,
                    valueToRead.DataEncoding,
                    ref continuationPoint);

                // save the node until the entire operation is completed.
                if (result == null)
                {
                    // A null result means the single-node read deferred this node, so the handle,
                    // request and continuation point are queued together at matching positions for
                    // the bulk call in FinishHistoryReadDataTransaction.
                    transaction.HistoryDataHandles.Add(operationHandle);
                    transaction.Add(valueToRead);
                    transaction.Add(continuationPoint);
                    return StatusCodes.Good;
                }

                // save the operation until the result is returned to the client.
                if (continuationPoint != null)
                {
                    // When the read stopped at a page limit it sets continuationPoint, which is
                    // stored here and returned to the client as bytes that a later request passes
                    // back through LoadContinuationPoint.
                    result.ContinuationPoint = SaveContinuationPoint(transaction.Context, continuationPoint);
                }

                ((HistoryReadDataCompleteEventHandler)transaction.Callback).Invoke(operationHandle, transaction.CallbackData, result, false);

                // Good means only that the node was handled; a failed read reaches the client
                // through the status inside the result passed to the callback.
                return StatusCodes.Good;
            }
            finally
            {
                if (TraceBase<TraceServerInternalModuleInfo>.IncludeProgramFlow)
                {
                    TraceBase<TraceServerInternalModuleInfo>.ProgramFlow("<= BaseNodeManager.BeginHistoryReadData()");
                }
            }
        }

        /// <summary>
        /// Reads the raw data.
        /// </summary>
        protected virtual HistoryReadResult HistoryReadRaw(
            RequestContext context,
            ReadRawModifiedDetails details,
            HistoryDataHandle nodeHandle,
            TimestampsToReturn timestampsToReturn,
            String indexRange,
            QualifiedName dataEncoding,
            ref HistoryContinuationPoint continuationPoint)
        {
            // The entry trace is controlled by the IncludeData flag, unlike the Begin methods,
            // which use IncludeProgramFlow.
            if (TraceBase<TraceServerInternalModuleInfo>.IncludeData)
            {
                TraceBase<TraceServerInternalModuleInfo>.Data("=> BaseNodeManager.HistoryDataReadRaw(NodeId={0})", nodeHandle.NodeId);
            }

            try
            {
                // When modified values are read, mdata and data refer to the same object, so each
                // value added to data gets a matching ModificationInfo in mdata.
                HistoryData data = null;
                HistoryModifiedData mdata = null;
                HistoryReadResult result = new HistoryReadResult();

                // check if continuation point provided .
                HistoryDataReadRawContinuationPoint cp = null;

                // A continuing request must carry a raw-read continuation point; a point made by a
                // processed read fails here with BadContinuationPointInvalid.
                if (continuationPoint != null)
                {
                    if (!(continuationPoint is HistoryDataReadRawContinuationPoint cp1))
                    {
                        return new HistoryReadResult() { StatusCode = StatusCodes.BadContinuationPointInvalid };
                    }

                    cp = cp1;
                    // The ref parameter is cleared so that it comes back non-null only if this
                    // page also fills up.
                    continuationPoint = null;
                }
                else
                {   
                    // create a new continuation point.
                    cp = CreateHistoryContinuationPoint(context, details, nodeHandle, timestampsToReturn, indexRange, dataEncoding);
                    
                    // The default CreateHistoryContinuationPoint returns null, so raw history
                    // reads fail with BadHistoryOperationUnsupported unless a derived manager
                    // overrides it.
                    if (cp == null)
                    {
                        return new HistoryReadResult() { StatusCode = StatusCodes.BadHistoryOperationUnsupported };
                    }

                    // initialize other fields.
                    cp.IsReadModified = details.IsReadModified;
                }

                // create the result set.
                if (cp.IsReadModified)
                {
                    // IsReadModified is stored in the continuation point on the first request, so
                    // later pages keep the same result type even though details are not read
                    // again.
                    data = mdata = new HistoryModifiedData();
                }
                else
                {
                    // A plain raw read carries no ModificationInfos.
                    data = new HistoryData();
                }

                // save the previous value.
                DataValue value2 = null;

                // apply saved value from previous call.
                if (cp.SavedValue != null)
                {
                    // A saved value is one that was read but left out of the previous page. The
                    // previous call stopped without advancing the reader, so GetModificationInfo
                    // below still refers to that value's position.
                    data.DataValues.Add(cp.SavedValue);

                    if (mdata != null)
                    {
                        ModificationInfo modificationInfo = cp.Reader.GetModificationInfo();
                        mdata.ModificationInfos.Add(modificationInfo);
                    }

                    // Clearing the saved value stops it from being returned a second time if this
                    // page ends before another value is saved.
                    cp.SavedValue = null;
                }

                // read values.
                do
                {
                    // read the next value.
                    if (!cp.Reader.Next())
                    {
                        // Next returning false ends the read with no continuation point, so the
                        // client receives the last page.
                        break;
                    }

                    // fetch the current value.
                    value2 = cp.Reader.GetValue();

                    // end of data.
                    if (value2 == null)
                    {
                        // A null value also ends the read, and it ends the do/while loop too.
                        break;
                    }

                    // apply index range.
                    if (value2.StatusCode.IsGood())
                    {
                        // Index range and encoding are applied only to values with a Good status;
                        // values with other statuses pass through unchanged.
                        if (cp.ApplyIndexRangeAndEncoding)
                        {
                            value2 = ApplyIndexRangeAndEncoding(value2, cp.IndexRange, cp.DataEncoding);
                        }
                    }

                    // return continuation point with saved value.
                    if ((cp.NumValuesPerNode != 0 && data.DataValues.Count >= cp.NumValuesPerNode) ||
                        data.DataValues.Count >= Server.SessionManager.SessionLimits.MaxHistoryDataValuesPerRead)
                    {
                        // The limit is checked before the value is added, so a page holds exactly
                        // the limit and the surplus value is kept for the next call. For example,
                        // with NumValuesPerNode = 3 the fourth value read is saved, the page
                        // returns three, and the next call starts with the fourth. A
                        // NumValuesPerNode of 0 leaves only the server-wide
                        // MaxHistoryDataValuesPerRead limit.
                        cp.SavedValue = value2;
                        continuationPoint = cp;
                        break;
                    }

                    // remove timestamps.
                    value2 = RemoveTimestampsIfRequired(value2, timestampsToReturn);

                    // save values.
                    data.DataValues.Add(value2);

                    // ModificationInfos must stay parallel to DataValues, so an entry is added for
                    // each value added above.
                    if (mdata != null)
                    {
                        ModificationInfo modificationInfo = cp.Reader.GetModificationInfo();
                        mdata.ModificationInfos.Add(modificationInfo);
                    }
                }
                while (value2 != null);

                // set status if empty.
                if (data.DataValues.Count == 0)
                {
                    // An empty page is reported as GoodNoData; otherwise the result keeps its
                    // default status.
                    result.StatusCode = StatusCodes.GoodNoData;
                }

                // The data is wrapped as HistoryModifiedData or HistoryData, matching the kind of
                // read in the continuation point.
                result.HistoryData = new ExtensionObject(data);

                // return result.
                return result;
            }
            catch (Exception e)
            {
                // Exceptions become a status on the result, so a read error reaches the client
                // through the normal callback path.
                return new HistoryReadResult() { StatusCode = new StatusCode(e) };
            }
            finally
            {
                if (TraceBase<TraceServerInternalModuleInfo>.IncludeProgramFlow)
                {
                    // The exit trace is controlled by IncludeProgramFlow, while the entry trace
                    // uses IncludeData.
                    TraceBase<TraceServerInternalModuleInfo>.ProgramFlow("<= BaseNodeManager.HistoryDataReadRaw()");
                }
            }
        }

        /// <summary>
        /// Creates the a new history continuation point.
        /// </summary>
        protected virtual HistoryDataReadRawContinuationPoint CreateHistoryContinuationPoint(
            RequestContext context,
            ReadRawModifiedDetails details,
            HistoryDataHandle nodeHandle,
            TimestampsToReturn timestampsToReturn,
            String indexRange,
            QualifiedName dataEncoding)
        {
            // the adaptor must implement this method in order to support incremental returns.
            return null;
        }

        /// <summary>
        /// Reads the raw data.
        /// </summary>
        protected virtual void HistoryReadRaw(
            RequestContext context,
            HistoryDataTransactionHandle transaction,
            ReadRawModifiedDetails details,
            IList<HistoryDataOperationHandle> operationHandles,
            IList<HistoryReadValueId> valuesToRead,
            IList<HistoryContinuationPoint> continuationPoints)
        {
            // return an error for each node.
            for (int ii = 0; ii < operationHandles.Count; ii++)
            {
                ((HistoryReadDataCompleteEventHandler)transaction.Callback).Invoke(transaction.HistoryDataHandles[ii], transaction.CallbackData, new HistoryReadResult() { StatusCode = StatusCodes.BadNotSupported }, false);
            }
        }

        /// <summary>
        /// Begins an operation to read historic processed data.
        /// </summary>
        public StatusCode BeginHistoryReadProcessed(
            HistoryDataOperationHandle operationHandle,
            HistoryReadValueId valueToRead)
        {
            // write program flow to trace.
            if (TraceBase<TraceServerInternalModuleInfo>.IncludeProgramFlow)
            {
                // The entry and exit trace texts match those of the raw read, so the NodeId is
                // what tells the two apart in a trace.
                TraceBase<TraceServerInternalModuleInfo>.ProgramFlow("=> BaseNodeManager.BeginHistoryReadData(NodeId={0})", operationHandle?.NodeId ?? NodeId.Null);
            }

            try
            {
                // validate arguments.
                if (operationHandle == null)
                {
                    throw new ArgumentNullException(nameof(operationHandle));
                }

                if (valueToRead == null)
                {
                    throw new ArgumentNullException(nameof(valueToRead));
                }

                if (operationHandle.ReadManager != this)
                {
                    throw new ArgumentException("HistoryDataOperationHandle passed to wrong IHistoryReadDataManager", nameof(operationHandle));
                }

                // The same checks as for raw reads apply here, but the transaction must be of type
                // HistoryReadProcessed.
                if (operationHandle.Transaction is not HistoryDataTransactionHandle transaction || transaction.Done || transaction.TransactionType != TransactionType.HistoryReadProcessed)
                {
                    throw new ArgumentException("Transaction for HistoryDataOperationHandle is not valid.", nameof(operationHandle));
                }
                
                // The processed read below takes this point by ref and sets it again only if its
                // page fills up.
                HistoryContinuationPoint continuationPoint = null;

                // load continuation point.
                if (!ByteString.IsNull(valueToRead.ContinuationPoint))
                {
                    // An unknown or expired continuation ByteString fails the node before any
                    // timestamp, access or time-range check is made.
                    continuationPoint = LoadContinuationPoint(transaction.Context, valueToRead.ContinuationPoint);

                    if (continuationPoint == null)
                    {
                        return StatusCodes.BadContinuationPointInvalid;
                    }
                }
                
                // CTT script seems to expect non-initial request to 'succeed' when called with invalid Timestamp arg combo
                else if(transaction.TimestampsToReturn == TimestampsToReturn.Neither)
                {
                    // The Neither check applies only to an initial request; a request with a
                    // continuation point skips it and keeps the timestamp choice already stored on
                    // the transaction.
                    return StatusCodes.BadTimestampNotSupported;
                }

                // check user access rights.
                if (operationHandle.NodeHandle.UserAccessManager != null)
                {
                    // Unlike the raw path, the access check here runs after the continuation and
                    // timestamp checks, so those failures take precedence.
                    if (!operationHandle.NodeHandle.UserAccessManager.HasAccess(transaction.Context, operationHandle.NodeHandle, UserAccessMask.ReadDataHistory))
                    {
                        return StatusCodes.BadUserAccessDenied;
                    }
                }

                // validate start/end time.
                var readDetails = transaction.Details as ReadProcessedDetails;

                // Equal start and end times give no interval to aggregate and are rejected before
                // reading. The aggregate for this node is then taken from AggregateType at the
                // operation handle's Index, so that list must line up with the request's nodes.
                if (readDetails.StartTime == readDetails.EndTime)
                {
                    return StatusCodes.BadInvalidArgument;
                }

                // read value.
                HistoryReadResult result = HistoryReadProcessed(
                    transaction.Context,
                    transaction.Details as ReadProcessedDetails,
                    operationHandle.NodeHandle,
                    transaction.TimestampsToReturn,
                    readDetails.AggregateType[operationHandle.Index],
                    valueToRead.IndexRange,
                    valueToRead.DataEncoding,
                    ref continuationPoint);

                // save the node until the entire operation is completed.
                if (result == null)
                {
                    // Deferral works as in the raw path: a null result queues the handle, request
                    // and continuation point together for the bulk processed overload.
                    transaction.HistoryDataHandles.Add(operationHandle);
                    transaction.Add(valueToRead);
                    transaction.Add(continuationPoint);
                    return StatusCodes.Good;
                }

                // save the operation until the result is returned to the client.
                if (continuationPoint != null)
                {
                    // The continuation point holds the reader and the aggregate calculator, so the
                    // next request resumes both where this page stopped.
                    result.ContinuationPoint = SaveContinuationPoint(transaction.Context, continuationPoint);
                }

                ((HistoryReadDataCompleteEventHandler)transaction.Callback).Invoke(operationHandle, transaction.CallbackData, result, false);

                // Good here means the node was handled; any read failure is carried by the status
                // in the callback result.
                return StatusCodes.Good;
            }
            finally
            {
                if (TraceBase<TraceServerInternalModuleInfo>.IncludeProgramFlow)
                {
                    TraceBase<TraceServerInternalModuleInfo>.ProgramFlow("<= BaseNodeManager.BeginHistoryReadData()");
                }
            }
        }

        /// <summary>
        /// Reads the processed data.
        /// </summary>
        protected virtual HistoryReadResult HistoryReadProcessed(
            RequestContext context,
            ReadProcessedDetails details,
            HistoryDataHandle nodeHandle,
            TimestampsToReturn timestampsToReturn,
            NodeId aggregateId,
            string indexRange,
            QualifiedName dataEncoding,
            ref HistoryContinuationPoint continuationPoint)
        {
            // Entry tracing is controlled by IncludeData and exit tracing by IncludeProgramFlow,
            // the same as in the raw read.
            if (TraceBase<TraceServerInternalModuleInfo>.IncludeData)
            {
                TraceBase<TraceServerInternalModuleInfo>.Data("=> BaseNodeManager.HistoryDataReadProcessed(NodeId={0})", nodeHandle.NodeId);
            }

            try
            {
                // The result keeps its default status on success; only the error paths below set
                // one.
                HistoryReadResult result = new HistoryReadResult();

                // validate start/end time.
                if (details.StartTime == details.EndTime)
                {
                    // The time check is repeated here, so overrides and other callers of this
                    // method get the same rule as BeginHistoryReadProcessed.
                    result.StatusCode = StatusCodes.BadInvalidArgument;
                    return result;
                }

                // A processed read needs a continuation point that holds both a Reader and a
                // Calculator.
                HistoryDataReadProcessedContinuationPoint cp = null;

                if (continuationPoint != null)
                {
                    // A continuation point from a raw read is rejected here, just as the raw read
                    // rejects one from a processed read.
                    if (!(continuationPoint is HistoryDataReadProcessedContinuationPoint cp1))
                    {
                        return new HistoryReadResult() { StatusCode = StatusCodes.BadContinuationPointInvalid };
                    }

                    cp = cp1;
                    // Clearing the ref parameter means it is set again only when this page reaches
                    // the value limit.
                    continuationPoint = null;
                }
                else
                {
                    // create a new continuation point.
                    cp = CreateHistoryContinuationPoint(context, details, nodeHandle, timestampsToReturn, indexRange, dataEncoding, aggregateId);

                    // This calls the overload that takes an aggregate id, which is not shown here;
                    // a null from it is reported as BadHistoryOperationUnsupported.
                    if (cp == null)
                    {
                        return new HistoryReadResult() { StatusCode = StatusCodes.BadHistoryOperationUnsupported };
                    }
                }

                // create complete history.
                HistoryData data = new HistoryData();

                // process up to the maximum number of values to read.
                DataValue rawValue = null, processedValue = null;

                // Each pass feeds one raw value to the calculator and then drains every processed
                // value that value completes, using GetProcessedValue(false). The break in the
                // inner loop only leaves the inner loop, and the outer condition then ends reading
                // because continuationPoint is set.
                do
                {
                    // read the next value.
                    if (!cp.Reader.Next())
                    {
                        // When the reader has no more values, control goes to the final flush
                        // below instead of returning at once.
                        break;
                    }

                    // fetch the next raw value.
                    rawValue = cp.Reader.GetValue();

                    // end of data.
                    if (rawValue == null)
                    {
                        // A null raw value also ends reading and leads to the flush.
                        break;
                    }

                    // queue the raw value which is used to calculate all aggregates.
                    cp.Calculator.QueueRawValue(rawValue);

                    // calculate aggregate.
                    processedValue = cp.Calculator.GetProcessedValue(false);

                    // process all timeslices.
                    while (processedValue != null)
                    {
                        // apply index range.
                        if (processedValue.StatusCode.IsGood())
                        {
                            // As in the raw read, index range and encoding are applied only to
                            // Good values.
                            if (cp.ApplyIndexRangeAndEncoding)
                            {
                                processedValue = ApplyIndexRangeAndEncoding(processedValue, cp.IndexRange, cp.DataEncoding);
                            }
                        }

                        // remove timestamps.
                        processedValue = RemoveTimestampsIfRequired(processedValue, timestampsToReturn);

                        // save to results.
                        data.DataValues.Add(processedValue);

                        // return continuationPoint if too many values have been read.
                        if (data.DataValues.Count >= Server.SessionManager.SessionLimits.MaxHistoryDataValuesPerRead)
                        {
                            // Unlike the raw read, the value that reaches the limit is kept in the
                            // page, and nothing is saved. For example, with
                            // MaxHistoryDataValuesPerRead = 100, the hundredth processed value is
                            // added, and any values still held by the calculator are read on the
                            // next call.
                            continuationPoint = cp;
                            break;
                        }

                        // get next aggregate.
                        processedValue = cp.Calculator.GetProcessedValue(false);
                    }
                }
                while (continuationPoint == null);

                // force last aggregate to be returned.
                processedValue = continuationPoint == null ? cp.Calculator.GetProcessedValue(true) : null;

                // The final flush runs only when no page limit was hit. It calls GetProcessedValue
                // with true until that returns null, so intervals still held by the calculator go
                // into this page.
                while (processedValue != null)
                {
                    // apply index range.
                    if (processedValue.StatusCode.IsGood())
                    {
                        // Flushed values get the same index range, encoding and timestamp handling
                        // as values produced during reading.
                        if (cp.ApplyIndexRangeAndEncoding)
                        {
                            processedValue = ApplyIndexRangeAndEncoding(processedValue, cp.IndexRange, cp.DataEncoding);
                        }
                    }

                    // remove timestamps.
                    processedValue = RemoveTimestampsIfRequired(processedValue, timestampsToReturn);

                    // save values.
                    data.DataValues.Add(processedValue);

                    // return continuationPoint if too many values have been read.
                    if (data.DataValues.Count >= Server.SessionManager.SessionLimits.MaxHistoryDataValuesPerRead)
                    {
                        // Hitting the limit during the flush also returns the continuation point,
                        // so the rest of the flushed values come in a later call.
                        continuationPoint = cp;
                        break;
                    }

                    // get next aggregate.
                    processedValue = cp.Calculator.GetProcessedValue(true);
                }

                // save results.
                result.HistoryData = new ExtensionObject(data);

                // return result.
                return result;
            }
            catch (Exception e)
            {
                // Exceptions become a status on the result; continuationPoint may be null at this
                // point, so no further page is offered.
                return new HistoryReadResult() { StatusCode = new StatusCode(e) };
            }
            finally
            {
                if (TraceBase<TraceServerInternalModuleInfo>.IncludeProgramFlow)
                {
                    // The exit trace is controlled by IncludeProgramFlow and is written on every
                    // return path, including after an exception.
                    TraceBase<TraceServerInternalModuleInfo>.ProgramFlow("<= BaseNodeManager.HistoryDataReadProcessed()");
                }
            }
        }
        #endregion
    }
}
