/*
 * Implements the node manager's history read paths for processed and at-time data, and the entry
 * points for history updates and raw deletes. Each Begin method checks that the operation handle
 * belongs to this manager and that its transaction is still open, then checks user access and
 * calls a per-node virtual. A non-null result from that virtual goes straight to the transaction's
 * callback. A null result queues the handle and its details on the transaction;
 * FinishHistoryUpdateDataTransaction later dispatches the queued update and delete items by
 * transaction type to batch virtuals, which in this base class report BadNotSupported for each
 * item. At-time reads open one raw reader over the span of the requested times and, for each
 * requested time, return either the exact sample or a stepped or sloped interpolation.
 */
#region Using Directives

using System;
using System.Collections.Generic;
using System.Security.Cryptography.X509Certificates;
using System.Linq.Expressions;

using NormeTra.UaBase;

using TEventList = System.Collections.Generic.List<NormeTra.UaServer.EventData>;
using TQualifiedNameList = NormeTra.UaBase.TrackedObjectList<NormeTra.UaBase.QualifiedName>;
using TVariantList = NormeTra.UaBase.TrackedObjectList<NormeTra.UaBase.Variant>;
using TArgumentList = System.Collections.Generic.List<NormeTra.UaBase.Argument>;
using TraceBase = NormeTra.UaBase.TraceBase<NormeTra.UaServer.TraceServerInternalModuleInfo>;
using System.Runtime.ConstrainedExecution;

#endregion

namespace NormeTra.UaServer
{
    /// <summary>
    /// Provides a base implementation of a node manager for managing nodes in namespaces.
    /// </summary>
    public partial class BaseNodeManager : IDisposable, IObjectMappingManager, IUserAccessManager, IAdvancedNodeManager, IEventManagerEx, IEventManager, INotifierManagerCallback, IConditionMethods, IAlarmConditionMethods, IAcknowledgeableConditionMethods, IShelvedStateMachineMethods, IHistoryReadDataManager, IHistoryUpdateDataManager, IHistoryReadEventManager, IHistoryUpdateEventManager, IIOManager, IMethodManager, IModelManager, INodeAccessInfoFactory, INodeManagementManager, IDefinitionHelper, INodeManagerEx, INodeManager
    {
        #region IHistoryReadDataManager Members

        #region Protected Members

        /// <remarks/>
        protected virtual HistoryDataReadProcessedContinuationPoint CreateHistoryContinuationPoint(
            RequestContext context,
            ReadProcessedDetails details,
            HistoryDataHandle nodeHandle,
            TimestampsToReturn timestampsToReturn,
            string indexRange,
            QualifiedName dataEncoding,
            NodeId aggregateId)
        {
            // Reads the whole processed interval as raw data, with no bounding values and
            // NumValuesPerNode 0, which the OPC UA history model treats as no limit on the value
            // count.
            var rawdetails = new ReadRawModifiedDetails { StartTime = details.StartTime, EndTime = details.EndTime, ReturnBounds = false, NumValuesPerNode = 0, IsReadModified = false };

            // Delegates to the raw-modified overload to get a reader; a null there means the node
            // cannot serve this history request, and the null is passed back to the caller.
            var point = CreateHistoryContinuationPoint(context, rawdetails, nodeHandle, timestampsToReturn, indexRange, dataEncoding);

            if (point == null)
            {
                return null;
            }

            // Only the reader is taken over from the raw point; the raw point object itself is not
            // returned.
            var precalcpoint = new HistoryDataReadProcessedContinuationPoint { Reader = point.Reader };
            // The flag lets later processing skip index range and encoding work when neither was
            // requested, for example an indexRange of "" with a null encoding gives false.
            precalcpoint.ApplyIndexRangeAndEncoding = !String.IsNullOrEmpty(indexRange) || !QualifiedName.IsNull(dataEncoding);
            precalcpoint.IndexRange = indexRange;
            precalcpoint.DataEncoding = dataEncoding;

            var stepped = false;
            // Works on a clone so that filling in server defaults and clearing sloped
            // extrapolation does not change the details object the client sent.
            var configurationToUse = (AggregateConfiguration)details.AggregateConfiguration.Clone();
            ReviseAggregateConfiguration(context, nodeHandle, configurationToUse, out stepped);

            // The calculator is bound to the request's start, end and processing interval, and to
            // the stepped flag read from the node rather than to anything in the request.
            precalcpoint.Calculator = Server.AggregateManager.CreateCalculator(
                    aggregateId,
                    details.StartTime,
                    details.EndTime,
                    details.ProcessingInterval,
                    stepped,
                    configurationToUse);

            return precalcpoint;
        }
        /// <remarks/>
        protected virtual void ReviseAggregateConfiguration(
            RequestContext context,
            HistoryDataHandle nodeHandle,
            AggregateConfiguration configurationToUse,
            out bool stepped)
        {
            // Reads the node's stepped flag through the internal client, using the browse path HA
            // Configuration then Stepped beneath the node.
            stepped = Server.InternalClient.ReadValue<bool>(context, nodeHandle.NodeId, new[] { (QualifiedName)"HA Configuration", (QualifiedName)"Stepped" }, true);
            // When the configuration asks for server defaults, four fields are overwritten with
            // the aggregate manager's defaults for this node; other fields keep their values.
            if (configurationToUse.UseServerCapabilitiesDefaults)
            {
                var defConfiguration = Server.AggregateManager.GetDefaultConfiguration(nodeHandle.NodeId);
                configurationToUse.PercentDataBad = defConfiguration.PercentDataBad;
                configurationToUse.PercentDataGood = defConfiguration.PercentDataGood;
                configurationToUse.TreatUncertainAsBad = defConfiguration.TreatUncertainAsBad;
                configurationToUse.UseSlopedExtrapolation = defConfiguration.UseSlopedExtrapolation;
            }
            // Cleared after the copy, so the configuration now carries explicit values instead of
            // a request for defaults.
            configurationToUse.UseServerCapabilitiesDefaults = false;
            if (stepped)
            {
                // A stepped node always gets sloped extrapolation switched off, whatever the
                // defaults or the client asked for.
                configurationToUse.UseSlopedExtrapolation = false;
            }
        }
        /// <remarks/>
        protected virtual void HistoryReadProcessed(
            RequestContext context,
            HistoryDataTransactionHandle transaction,
            ReadProcessedDetails details,
            IList<HistoryDataOperationHandle> operationHandles,
            IList<HistoryReadValueId> valueToRead,
            IList<HistoryContinuationPoint> continuationPoints)
        {
            // Base batch handler: every queued operation is answered through the transaction
            // callback with BadNotSupported, indexed in the same order the handles were queued.
            for (int i = 0; i < operationHandles.Count; i++)
            {
                ((HistoryReadDataCompleteEventHandler)transaction.Callback)(transaction.HistoryDataHandles[i], transaction.CallbackData, new HistoryReadResult() { StatusCode = StatusCodes.BadNotSupported}, false);
            }
        }
        #endregion
        /// <remarks/>
        public StatusCode BeginHistoryReadAtTime(
            HistoryDataOperationHandle operationHandle,
            HistoryReadValueId valueToRead)
        {
            if (TraceBase.IncludeProgramFlow)
            {
                TraceBase.ProgramFlow("=> BaseNodeManager.BeginHistoryReadData(NodeId={0})", operationHandle != null ? operationHandle.NodeId : NodeId.Null);
            }
            try
            {
                if (operationHandle == null) throw new ArgumentNullException(nameof(operationHandle));
                if (valueToRead == null) throw new ArgumentNullException(nameof(valueToRead));

                // Compares references, so the handle must have been routed to this exact manager
                // instance; a handle for another manager is a caller error and throws.
                if (!ReferenceEquals(operationHandle.ReadManager, this))
                {
                    throw new ArgumentException("HistoryDataOperationHandle passed to wrong IHistoryReadDataManager", "operationHandle");
                }

                var transaction = operationHandle.Transaction as HistoryDataTransactionHandle;

                // A missing transaction, a finished one, or one of any type other than at-time
                // read throws instead of returning a status code.
                if (transaction == null || transaction.Done || transaction.TransactionType != TransactionType.HistoryReadAtTime)
                {
                    throw new ArgumentException("Transaction for HistoryDataOperationHandle is not valid.", "operationHandle");
                }

                HistoryContinuationPoint continuationPoint = null;

                // set up continuation point for future reads if required.
                if (!ByteString.IsNull(valueToRead.ContinuationPoint))
                {
                    // A request with a continuation point resumes earlier work; a token that no
                    // longer loads yields BadContinuationPointInvalid for this operation.
                    continuationPoint = LoadContinuationPoint(transaction.Context, valueToRead.ContinuationPoint);

                    if (continuationPoint == null)
                    {
                        return StatusCodes.BadContinuationPointInvalid;
                    }
                }
                else if (transaction.TimestampsToReturn == TimestampsToReturn.Neither)
                {
                    // Checked only for fresh requests, so a continuation request with Neither is
                    // not rejected here.
                    return StatusCodes.BadTimestampNotSupported;
                }

                // Access is checked only when the node has a user access manager; without one, the
                // read goes ahead.
                if (operationHandle.NodeHandle.UserAccessManager != null && !operationHandle.NodeHandle.UserAccessManager.HasAccess(transaction.Context, operationHandle.NodeHandle, UserAccessMask.ReadDataHistory))
                {
                    return StatusCodes.BadUserAccessDenied;
                }

                // The continuation point is passed by ref; the per-node read may consume it by
                // clearing it, or leave a new one for the caller to save.
                var readResult = HistoryReadAtTime(
                    transaction.Context,
                    (ReadAtTimeDetails)transaction.Details,
                    operationHandle.NodeHandle,
                    transaction.TimestampsToReturn,
                    valueToRead.IndexRange,
                    valueToRead.DataEncoding,
                    ref continuationPoint);

                // operation still ongoing => queue.
                if (readResult == null)
                {
                    // A null result means the read is still pending, so the handle, the value id
                    // and the continuation point are queued in matching order for the batch
                    // handler.
                    transaction.HistoryDataHandles.Add(operationHandle);
                    transaction.Add(valueToRead);
                    transaction.Add(continuationPoint);
                    return StatusCodes.Good;
                }

                // save any continuation points.
                if (continuationPoint != null)
                {
                    // The point is stored through SaveContinuationPoint, and the value it returns
                    // is put in the result so the client can resume from it.
                    readResult.ContinuationPoint = SaveContinuationPoint(transaction.Context, continuationPoint);
                }

                ((HistoryReadDataCompleteEventHandler)transaction.Callback)(operationHandle, transaction.CallbackData, readResult, false);

                // Good here only means the operation was accepted; the per-operation status
                // reaches the client through the result given to the callback.
                return StatusCodes.Good;
            }
            finally
            {
                if (TraceBase.IncludeProgramFlow)
                {
                    TraceBase.ProgramFlow("<= BaseNodeManager.BeginHistoryReadData()");
                }
            }
        }

        #region Protected Members

        /// <remarks/>
        protected virtual HistoryReadResult HistoryReadAtTime(
            RequestContext context,
            ReadAtTimeDetails details,
            HistoryDataHandle nodeHandle,
            TimestampsToReturn timestampsToReturn,
            string indexRange,
            QualifiedName dataEncoding,
            ref HistoryContinuationPoint continuationPoint)
        {
            // Per-node at-time read: it always returns a result, including on error, and never
            // leaves a new continuation point, so each request completes in one call.
            if (TraceBase.IncludeData)
            {
                TraceBase.Data("=> BaseNodeManager.HistoryDataReadAtTime(NodeId={0})", nodeHandle.NodeId);
            }

            try
            {
                var result = new HistoryReadResult();

                HistoryDataReadAtTimeContinuationPoint point = null;

                // use continuation point if already available.
                if (continuationPoint != null)
                {
                    // A continuation point of any other kind, such as one from a processed read,
                    // is rejected with BadContinuationPointInvalid in the result.
                    point = continuationPoint as HistoryDataReadAtTimeContinuationPoint;

                    if (point == null)
                    {
                        return new HistoryReadResult() { StatusCode = StatusCodes.BadContinuationPointInvalid };
                    }

                    // The consumed point is cleared so that the caller does not save it again.
                    continuationPoint = null;
                }

                // create new continuation point.
                else
                {
                    // Without a continuation point, a new one is built; a null means the node has
                    // no readable history, reported as BadHistoryOperationUnsupported.
                    point = CreateHistoryContinuationPoint(context, details, nodeHandle, timestampsToReturn, indexRange, dataEncoding);

                    if (point == null)
                    {
                        return new HistoryReadResult() { StatusCode = StatusCodes.BadHistoryOperationUnsupported };
                    }
                }

                // build response.
                var values = new HistoryData();

                // Each pass adds exactly one value, so the output holds one value per requested
                // time, in request order.
                for (int ii = 0; ii < details.ReqTimes.Count; ii++)
                {
                    // Positions the reader at the requested time; the value it then reports is
                    // returned as is only when its source timestamp equals the requested time
                    // exactly.
                    point.Reader.Move(details.ReqTimes[ii], false, point.UseSimpleBounds);
                    var value = point.Reader.GetValue();

                    // return actual value.
                    if (value.SourceTimestamp == details.ReqTimes[ii])
                    {
                        values.DataValues.Add(value);
                    }

                    // estimate value at time.
                    else
                    {
                        // Otherwise the value is estimated from the reported value and the next
                        // usable one after it; after stays at its default if the reader has no
                        // further values.
                        DataValue after = default(DataValue);

                        var badDataFound = false;
                        // With simple bounds the first following value is taken even if bad;
                        // otherwise bad values are skipped and noted. Example: the reader sits at
                        // a good 10:00 sample, 10:01 is bad and 10:02 is good, so after becomes
                        // the 10:02 sample and badDataFound is true.
                        while (point.Reader.Next())
                        {
                            after = point.Reader.GetValue();

                            if (point.UseSimpleBounds)
                            {
                                break;
                            }

                            if (!after.StatusCode.IsBad())
                            {
                                break;
                            }

                            badDataFound = true;
                        }

                        DataValue result2 = null;

                        // Stepped nodes interpolate from the earlier value alone; the forward scan
                        // still runs, so skipped bad data affects the status in both modes.
                        if (point.Stepped)
                        {
                            result2 = AggregateCalculator.SteppedInterpolate(details.ReqTimes[ii], value);

                            if (StatusCode.IsNotBad(result2.StatusCode) & badDataFound)
                            {
                                // An interpolated value that is not bad, but was computed across
                                // skipped bad data, gets the code bits of this constant set on its
                                // status.
                                result2.StatusCode = result2.StatusCode.SetCodeBits(0x40A40000);
                            }
                        }
                        else
                        {
                            // Sloped interpolation uses both neighbours, the reported value and
                            // the next usable one.
                            result2 = AggregateCalculator.SlopedInterpolate(details.ReqTimes[ii], value, after);

                            if (StatusCode.IsNotBad(result2.StatusCode) & badDataFound)
                            {
                                result2.StatusCode = result2.StatusCode.SetCodeBits(0x40A40000);
                            }
                        }

                        // strip out timestamps according to requested configuration.
                        result2 = RemoveTimestampsIfRequired(result2, timestampsToReturn);
                        // Only interpolated values pass through timestamp removal; exact matches
                        // were added with their timestamps unchanged.
                        values.DataValues.Add(result2);
                    }
                }

                // The values are returned wrapped in an ExtensionObject as the result's history
                // data.
                result.HistoryData = new ExtensionObject(values);
                return result;
            }
            catch (Exception e)
            {
                // Any exception becomes a status on this operation's result instead of reaching
                // the caller.
                return new HistoryReadResult() { StatusCode = new StatusCode(e) };
            }
            finally
            {
                if (TraceBase.IncludeProgramFlow)
                {
                    TraceBase.ProgramFlow("<= BaseNodeManager.HistoryDataReadAtTime()");
                }
            }
        }

        /// <remarks/>
        protected virtual HistoryDataReadAtTimeContinuationPoint CreateHistoryContinuationPoint(
            RequestContext context,
            ReadAtTimeDetails details,
            HistoryDataHandle nodeHandle,
            TimestampsToReturn timestampsToReturn,
            string indexRange,
            QualifiedName dataEncoding)
        {
            // Finds the earliest and latest requested times; starting from MaxValue and MinValue
            // lets the first time set both. Example: times 10:05, 10:01 and 10:03 give start 10:01
            // and end 10:05. With no requested times the two extremes are passed on unchanged.
            var startTime = DateTime.MaxValue;
            var endTime = DateTime.MinValue;

            for (int ii = 0; ii < details.ReqTimes.Count; ii++)
            {
                if (startTime > details.ReqTimes[ii])
                {
                    startTime = details.ReqTimes[ii];
                }

                if (endTime < details.ReqTimes[ii])
                {
                    endTime = details.ReqTimes[ii];
                }
            }

            // Bounds are requested so the reader also has values just outside the first and last
            // times for interpolation.
            var readdetails = new ReadRawModifiedDetails() { StartTime = startTime, EndTime = endTime, ReturnBounds = true, NumValuesPerNode = 0, IsReadModified = false };

            // Reuses the raw-modified overload only to obtain a reader; null means no history is
            // available and is passed on.
            var point = CreateHistoryContinuationPoint(context, readdetails, nodeHandle, timestampsToReturn, indexRange, dataEncoding);

            if (point == null)
            {
                return null;
            }

            var stepped = false;
            // At-time requests carry no aggregate configuration, so server defaults are forced;
            // revising then fills them in and sets stepped from the node.
            var configurationToUse = new AggregateConfiguration() { UseServerCapabilitiesDefaults = true };
            ReviseAggregateConfiguration(context, nodeHandle, configurationToUse, out stepped);

            // Packs the reader with everything HistoryReadAtTime needs when it resumes, including
            // the requested times, the bounds mode and the stepped flag.
            var reft = new HistoryDataReadAtTimeContinuationPoint
            {
                Reader = point.Reader,
                TimestampsToReturn = timestampsToReturn,
                ApplyIndexRangeAndEncoding = !string.IsNullOrEmpty(indexRange) || !QualifiedName.IsNull(dataEncoding),
                IndexRange = indexRange,
                DataEncoding = dataEncoding,
                ReqTimes = details.ReqTimes,
                UseSimpleBounds = details.UseSimpleBounds,
                Stepped = stepped
            };


            return reft;
        }
        /// <remarks/>
        protected virtual void HistoryReadAtTime(
            RequestContext context,
            HistoryDataTransactionHandle transaction,
            ReadAtTimeDetails details,
            IList<HistoryDataOperationHandle> operationHandles,
            IList<HistoryReadValueId> valuesToRead,
            IList<HistoryContinuationPoint> continuationPoints)
        {
            // Base batch handler for at-time reads: each queued operation gets BadNotSupported
            // through the callback, indexed in queue order.
            for (int i = 0; i < operationHandles.Count; i++)
            {
                ((HistoryReadDataCompleteEventHandler)transaction.Callback)(transaction.HistoryDataHandles[i], transaction.CallbackData, new HistoryReadResult() { StatusCode = StatusCodes.BadNotSupported }, false);
            }
        }

        #endregion

        #endregion

        #region IHistoryUpdateDataManager Members

        /// <remarks/>
        public StatusCode BeginHistoryUpdateDataTransaction(
            RequestContext context,
            UInt32 totalItemCountHint,
            TransactionType transactionType,
            Delegate callback,
            object callbackData,
            out HistoryDataTransactionHandle handle)
        {
            if (TraceBase.IncludeProgramFlow)
            {
                TraceBase.ProgramFlow("=> BaseNodeManager.BeginHistoryUpdateDataTransaction()");
            }

            try
            {
                // Creates the transaction that later Begin calls attach to; the item count hint is
                // stored as the expected count, and the method always returns Good.
                handle = new HistoryDataTransactionHandle(context, transactionType, callback, callbackData);
                handle.ExpectedItemCount = totalItemCountHint;
                return StatusCodes.Good;
            }
            finally
            {
                if (TraceBase.IncludeProgramFlow)
                {
                    TraceBase.ProgramFlow("<= BaseNodeManager.BeginHistoryUpdateDataTransaction()");
                }
            }
        }
        /// <remarks/>
        public void FinishHistoryUpdateDataTransaction(
            HistoryDataTransactionHandle transaction)
        {
            if (TraceBase.IncludeProgramFlow)
            {
                TraceBase.ProgramFlow("=> BaseNodeManager.FinishHistoryUpdateDataTransaction()");
            }
            try
            {
                // Dispatches only when operations were queued; an empty transaction, or one of a
                // type not matched below, ends without any call.
                if (transaction.HistoryDataHandles.Count > 0)
                {
                    if (transaction.TransactionType == TransactionType.HistoryUpdateData)
                    {
                        // Each branch passes the queued handles together with the details list of
                        // matching type collected by transaction.Add, so handle i pairs with
                        // details i.
                        HistoryUpdateData(transaction.Context, transaction, transaction.HistoryDataHandles, transaction.GetList<UpdateDataDetails>());
                        return;
                    }
                    else if (transaction.TransactionType == TransactionType.HistoryUpdateStructured)
                    {
                        HistoryUpdateStructureData(transaction.Context, transaction, transaction.HistoryDataHandles, transaction.GetList<UpdateStructureDataDetails>());
                        return;
                    }
                    else if (transaction.TransactionType == TransactionType.HistoryDeleteRaw)
                    {
                        HistoryDeleteRaw(transaction.Context, transaction, transaction.HistoryDataHandles, transaction.GetList<DeleteRawModifiedDetails>());
                        return;
                    }
                    else if (transaction.TransactionType == TransactionType.HistoryDeleteAtTime)
                    {
                        HistoryDeleteAtTime(transaction.Context, transaction, transaction.HistoryDataHandles, transaction.GetList<DeleteAtTimeDetails>());
                        return;
                    }
                }
            }
            finally
            {
                if (TraceBase.IncludeProgramFlow)
                {
                    TraceBase.ProgramFlow("<= BaseNodeManager.FinishHistoryUpdateDataTransaction()");
                }
            }
        }
        /// <remarks/>
        public StatusCode BeginHistoryUpdateData(
            HistoryDataOperationHandle operationHandle,
            UpdateDataDetails details)
        {
            if (TraceBase.IncludeProgramFlow)
            {
                TraceBase.ProgramFlow("=> BaseNodeManager.BeginHistoryUpdateRaw(NodeId={0})", operationHandle != null ? operationHandle.NodeId : NodeId.Null);
            }
            try
            {
                if (operationHandle == null) throw new ArgumentNullException(nameof(operationHandle));
                if (details == null) throw new ArgumentNullException(nameof(details));

                // Update requests are checked against UpdateManager, not ReadManager; unlike
                // reads, the transaction type is not checked here.
                if (!ReferenceEquals(operationHandle.UpdateManager, this))
                {
                    throw new ArgumentException("HistoryDataOperationHandle passed to wrong IHistoryUpdateDataManager", "operationHandle");
                }

                var transaction = operationHandle.Transaction as HistoryDataTransactionHandle;

                if (transaction == null || transaction.Done)
                {
                    throw new ArgumentException("Transaction for HistoryDataOperationHandle is not valid.", "operationHandle");
                }

                if (operationHandle.NodeHandle.UserAccessManager != null)
                {
                    // The needed right depends on PerformInsertReplace: Insert needs
                    // InsertDataHistory, and any other value needs UpdateDataHistory.
                    if (details.PerformInsertReplace != PerformUpdateType.Insert)
                    {
                        if (!operationHandle.NodeHandle.UserAccessManager.HasAccess(transaction.Context, operationHandle.NodeHandle, UserAccessMask.UpdateDataHistory))
                        {
                            return StatusCodes.BadUserAccessDenied;
                        }
                    }
                    else
                    {
                        if (!operationHandle.NodeHandle.UserAccessManager.HasAccess(transaction.Context, operationHandle.NodeHandle, UserAccessMask.InsertDataHistory))
                        {
                            return StatusCodes.BadUserAccessDenied;
                        }
                    }
                }

                // In this base class the per-node call returns null, so every update is queued and
                // answered later by the batch handler.
                var result = HistoryUpdateData(transaction.Context, operationHandle.NodeHandle, details);

                // operation queued
                if (result == null)
                {
                    // Handle and details are appended together to keep the parallel lists aligned
                    // for FinishHistoryUpdateDataTransaction.
                    transaction.HistoryDataHandles.Add(operationHandle);
                    transaction.Add(details);
                    return StatusCodes.Good;
                }

                ((HistoryUpdateDataCompleteEventHandler)transaction.Callback)(operationHandle, transaction.CallbackData, result, false);

                return StatusCodes.Good;
            }
            finally
            {
                if (TraceBase.IncludeProgramFlow)
                {
                    TraceBase.ProgramFlow("<= BaseNodeManager.BeginHistoryUpdateRaw()");
                }
            }
        }
        #region Protected Members

        /// <remarks/>
        protected virtual HistoryUpdateResult HistoryUpdateData(
            RequestContext context,
            HistoryDataHandle nodeHandle,
            UpdateDataDetails details)
        {
            if (TraceBase.IncludeData)
            {
                TraceBase.Data("=> BaseNodeManager.HistoryUpdateRaw(NodeId={0})", nodeHandle.NodeId);
            }
            
            try
            {
                // Returning null marks the update as queued; a subclass can return a result here
                // to complete the operation at once.
                return null;
            }
            catch (Exception e)
            {
                return new HistoryUpdateResult() { StatusCode = new StatusCode(e) };
            }
            finally
            {
                if (TraceBase.IncludeProgramFlow)
                {
                    TraceBase.ProgramFlow("<= HistoryUpdateRaw.HistoryUpdateData()");
                }
            }
        }

        /// <remarks/>
        protected virtual void HistoryUpdateData(
            RequestContext context,
            HistoryDataTransactionHandle transaction,
            IList<HistoryDataOperationHandle> operationHandles,
            IList<UpdateDataDetails> details)
        {
            // Base batch handler: every queued update is answered through the callback with
            // BadNotSupported.
            for (int i = 0; i < operationHandles.Count; i++)
            {
                ((HistoryUpdateDataCompleteEventHandler)transaction.Callback)(transaction.HistoryDataHandles[i], transaction.CallbackData, new HistoryUpdateResult() { StatusCode = StatusCodes.BadNotSupported }, false);
            }
        }


        /// <remarks/>
        public StatusCode BeginHistoryUpdateStructureData(
            HistoryDataOperationHandle operationHandle,
            UpdateStructureDataDetails details)
        {
            // Structured updates follow the same validation, access and queueing rules as
            // BeginHistoryUpdateData.
            if (TraceBase.IncludeProgramFlow)
            {
                TraceBase.ProgramFlow("=> BaseNodeManager.BeginHistoryUpdateStructureData(NodeId={0})", operationHandle != null ? operationHandle.NodeId : NodeId.Null);
            }
            try
            {
                if (operationHandle == null) throw new ArgumentNullException(nameof(operationHandle));
                if (details == null) throw new ArgumentNullException(nameof(details));

                if (!ReferenceEquals(operationHandle.UpdateManager, this))
                {
                    throw new ArgumentException("HistoryDataOperationHandle passed to wrong IHistoryUpdateDataManager", "operationHandle");
                }

                var transaction = operationHandle.Transaction as HistoryDataTransactionHandle;

                if (transaction == null || transaction.Done)
                {
                    throw new ArgumentException("Transaction for HistoryDataOperationHandle is not valid.", "operationHandle");
                }

                // Same rights split as for data updates: Insert needs InsertDataHistory, and any
                // other value needs UpdateDataHistory.
                if (operationHandle.NodeHandle.UserAccessManager != null)
                {
                    if (details.PerformInsertReplace != PerformUpdateType.Insert)
                    {
                        if (!operationHandle.NodeHandle.UserAccessManager.HasAccess(transaction.Context, operationHandle.NodeHandle, UserAccessMask.UpdateDataHistory))
                        {
                            return StatusCodes.BadUserAccessDenied;
                        }
                    }
                    else
                    {
                        if (!operationHandle.NodeHandle.UserAccessManager.HasAccess(transaction.Context, operationHandle.NodeHandle, UserAccessMask.InsertDataHistory))
                        {
                            return StatusCodes.BadUserAccessDenied;
                        }
                    }
                }

                // In this base class the per-node call returns null, so the item is queued for the
                // structured batch handler.
                var result = HistoryUpdateStructureData(transaction.Context, operationHandle.NodeHandle, details);

                // operation queued
                if (result == null)
                {
                    // Handle and details are appended together to keep the lists aligned for
                    // dispatch.
                    transaction.HistoryDataHandles.Add(operationHandle);
                    transaction.Add(details);
                    return StatusCodes.Good;
                }

                ((HistoryUpdateDataCompleteEventHandler)transaction.Callback)(operationHandle, transaction.CallbackData, result, false);

                return StatusCodes.Good;
            }
            finally
            {
                if (TraceBase.IncludeProgramFlow)
                {
                    TraceBase.ProgramFlow("<= BaseNodeManager.BeginHistoryUpdateStructureData()");
                }
            }
        }
        #region Protected Members

        /// <remarks/>
        protected virtual HistoryUpdateResult HistoryUpdateStructureData(
            RequestContext context,
            HistoryDataHandle nodeHandle,
            UpdateStructureDataDetails details)
        {
            if (TraceBase.IncludeData)
            {
                TraceBase.Data("=> BaseNodeManager.HistoryUpdateStructureData(NodeId={0})", nodeHandle.NodeId);
            }

            try
            {
                // A null result queues the structured update; overrides can return a result to
                // finish it at once.
                return null;
            }
            catch (Exception e)
            {
                return new HistoryUpdateResult() { StatusCode = new StatusCode(e) };
            }
            finally
            {
                if (TraceBase.IncludeProgramFlow)
                {
                    TraceBase.ProgramFlow("<= HistoryUpdateRaw.HistoryUpdateStructureData");
                }
            }
        }

        /// <remarks/>
        protected virtual void HistoryUpdateStructureData(
            RequestContext context,
            HistoryDataTransactionHandle transaction,
            IList<HistoryDataOperationHandle> operationHandles,
            IList<UpdateStructureDataDetails> details)
        {
            // Each queued structured update gets BadNotSupported through the callback.
            for (int i = 0; i < operationHandles.Count; i++)
            {
                ((HistoryUpdateDataCompleteEventHandler)transaction.Callback)(transaction.HistoryDataHandles[i], transaction.CallbackData, new HistoryUpdateResult() { StatusCode = StatusCodes.BadNotSupported }, false);
            }
        }
        #endregion
        #endregion

        #endregion

        /// <summary>
        /// Starts a raw delete for one node; it validates like the update paths, needs the
        /// DeleteDataHistory right, and queues the request when the per-node delete returns null.
        /// </summary>
        public StatusCode BeginHistoryDeleteRaw(
            HistoryDataOperationHandle operationHandle,
            DeleteRawModifiedDetails details)
        {
            if (TraceBase.IncludeProgramFlow)
            {
                TraceBase.ProgramFlow("=> BaseNodeManager.BeginHistoryDeleteRaw(NodeId={0})", operationHandle != null ? operationHandle.NodeId : NodeId.Null);
            }
            try
            {
                if (operationHandle == null) throw new ArgumentNullException(nameof(operationHandle));
                if (details == null) throw new ArgumentNullException(nameof(details));

                if (!ReferenceEquals(operationHandle.UpdateManager, this))
                {
                    throw new ArgumentException("HistoryDataOperationHandle passed to wrong IHistoryUpdateDataManager", "operationHandle");
                }

                var transaction = operationHandle.Transaction as HistoryDataTransactionHandle;

                if (transaction == null || transaction.Done)
                {
                    throw new ArgumentException("Transaction for HistoryDataOperationHandle is not valid.", "operationHandle");
                }

                if (operationHandle.NodeHandle.UserAccessManager != null)
                {
                    // Any delete needs DeleteDataHistory, whatever the details contain.
                    if (!operationHandle.NodeHandle.UserAccessManager.HasAccess(transaction.Context, operationHandle.NodeHandle, UserAccessMask.DeleteDataHistory))
                    {
                        return StatusCodes.BadUserAccessDenied;
                    }
                }

                // A non-null result goes straight to the callback; a null one queues the delete
                // for FinishHistoryUpdateDataTransaction.
                var result = HistoryDeleteRaw(transaction.Context, operationHandle.NodeHandle, details);

                // operation queued
                if (result == null)
                {
                    // Queued in matching order so the batch delete receives handles and details at
                    // the same index.
                    transaction.HistoryDataHandles.Add(operationHandle);
                    transaction.Add(details);
                    return StatusCodes.Good;
                }

                ((HistoryUpdateDataCompleteEventHandler)transaction.Callback)(operationHandle, transaction.CallbackData, result, false);

                return StatusCodes.Good;
            }
            finally
            {
                if (TraceBase.IncludeProgramFlow)
                {
                    TraceBase.ProgramFlow("<= BaseNodeManager.BeginHistoryDeleteRaw()");
                }
            }
        }
    }
}
