/*
 * Implements the per-operation read, write and monitoring entry points of the node manager, plus
 * the read path for in-memory nodes. Each Begin method checks its handle and the
 * DataTransactionHandle it belongs to, then calls a synchronous helper. If the helper returns a
 * result, the transaction's callback is called at once. If it returns null, the handle and its
 * settings are queued on the transaction so the operation can be completed later. Queued reads are
 * finished by FinishReadTransaction, which hands the queued handles and ReadValueId list to the
 * batch Read overload. ReadInMemoryNode combines access-restriction and user-access checks, reads
 * the attribute under m_lock, adjusts user-specific attributes and the value status, and then
 * localizes text through Translate.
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
    /// A class that provides access to the OPC UA information model.
    /// </summary>
    public partial class BaseNodeManager : IDisposable, INodeManager
    {
        #region Read/Write Implementation

        /// <summary>
        /// Begins the process read the specified attribute.
        /// </summary>
        /// <param name="operationHandle">The operation handle.</param>
        /// <param name="settings">The read settings.</param>
        /// <returns>StatusCode.</returns>
        public StatusCode BeginRead(NodeAttributeOperationHandle operationHandle, ReadValueId settings)
        {
            #region Tracing Code
            // The trace call sits behind the IncludeProgramFlow check, so its null-safe NodeId and
            // AttributeId arguments are only evaluated when program-flow tracing is switched on.
            if (TraceBase<TraceServerInternalModuleInfo>.IncludeProgramFlow)
            {
                TraceBase<TraceServerInternalModuleInfo>.ProgramFlow("=> BaseNodeManager.BeginRead(NodeId={0},AttributeId={1})", operationHandle != null ? operationHandle.NodeId : NodeId.Null, operationHandle != null ? operationHandle.AttributeId : 0);
            }
            #endregion

            // The try/finally writes the exit trace on every path, including early status returns
            // and thrown argument exceptions.
            try
            {
                // A missing handle or missing settings is a caller error and is thrown. Problems
                // with the requested attribute are instead returned as a status further down.
                if (operationHandle == null) { throw new ArgumentNullException("nodeHandle"); }
                if (settings == null) { throw new ArgumentNullException("settings"); }

                // A handle may only be processed by the IOManager it names. A handle routed to
                // another manager is rejected before anything is added to the transaction.
                if (operationHandle.IOManager != this) { throw new ArgumentException("NodeAttributeOperationHandle passed to wrong IOManager", "nodeHandle"); }

                var context = operationHandle.Transaction as DataTransactionHandle;

                // The transaction must be a DataTransactionHandle that is not yet Done. The
                // callback, the callback data and the queues for deferred work all live on it.
                if (context == null || context.Done) { throw new ArgumentException("Transaction for NodeAttributeOperationHandle is not valid.", "nodeHandle"); }

                // check valid attribute.
                if (!Attributes.IsValid(settings.AttributeId))
                {
                    // An invalid attribute id is returned as this operation's status rather than
                    // thrown, so the caller can report it per item.
                    return StatusCodes.BadAttributeIdInvalid;
                }

                // sanity check the index range.
                if (settings.AttributeId != Attributes.Value && !String.IsNullOrEmpty(settings.IndexRange))
                {
                    // An index range is only meaningful on the Value attribute. For example,
                    // asking for DisplayName with IndexRange "1:2" returns BadIndexRangeNoData
                    // without touching the node.
                    return StatusCodes.BadIndexRangeNoData;
                }

                // The encoding is checked before any read. Any bad status from
                // ValidateDataEncoding is returned unchanged, and the node is not read.
                var result = ValidateDataEncoding(operationHandle.Transaction.Context, operationHandle.NodeHandle, settings.DataEncoding);

                if (result.IsBad())
                {
                    return result;
                }

                // attempt to read the value.
                var value = Read(context.Context, operationHandle.NodeHandle, settings.IndexRange, settings.DataEncoding);

                // async operation required.
                if (value == null)
                {
                    // save the node operation context for later.
                    context.NodeHandles.Add(operationHandle);
                    // A null value from Read means there is no synchronous path for this handle
                    // type. The handle and its ReadValueId are appended to two lists in step, so
                    // the nth entry of NodeHandles pairs with the nth ReadValueId that
                    // FinishReadTransaction later gets through GetList.
                    context.Add(settings);

                    // Good here only means the operation was accepted. The real outcome reaches
                    // the caller later through the transaction callback.
                    return StatusCodes.Good;
                }

                // invoke callback.
                ((ReadCompleteEventHandler)context.Callback)(operationHandle, context.CallbackData, value, false);
                // A synchronous result, including a bad status wrapped in the DataValue, is
                // delivered only through the callback. The returned Good just confirms the
                // operation was handled.
                return StatusCodes.Good;
            }
            finally
            {
                #region Tracing Code
                if (TraceBase<TraceServerInternalModuleInfo>.IncludeProgramFlow)
                {
                    TraceBase<TraceServerInternalModuleInfo>.ProgramFlow("<= BaseNodeManager.BeginRead()");
                }
                #endregion
            }
        }

        /// <summary>
        /// Begins the process write the specified attribute.
        /// </summary>
        /// <param name="operationHandle">The node handle.</param>
        /// <param name="settings">The write settings.</param>
        /// <returns>The status code for the write operation.</returns>
        public StatusCode BeginWrite(NodeAttributeOperationHandle operationHandle, WriteValue settings)
        {
            #region Tracing Code
            // Write tracing uses the IncludeData level, not IncludeProgramFlow as the read and
            // monitoring methods do.
            if (TraceBase<TraceServerInternalModuleInfo>.IncludeData)
            {
                TraceBase<TraceServerInternalModuleInfo>.Data("=> BaseNodeManager.BeginWrite(NodeId={0},AttributeId={1})", operationHandle != null ? operationHandle.NodeId : NodeId.Null, operationHandle != null ? operationHandle.AttributeId : 0);
            }
            #endregion

            try
            {
                // check parameters.
                if (operationHandle == null) { throw new ArgumentNullException("nodeHandle"); }
                if (settings == null) { throw new ArgumentNullException("settings"); }

                // Handles that belong to another IOManager are refused before the attribute or
                // transaction is examined.
                if (operationHandle.IOManager != this) { throw new ArgumentException("NodeAttributeOperationHandle passed to wrong IOManager", "nodeHandle"); }

                // check valid attribute.
                if (!Attributes.IsValid(settings.AttributeId))
                {
                    // Here the attribute id is checked before the transaction. An invalid id
                    // therefore yields BadAttributeIdInvalid even when the transaction is missing
                    // or already Done.
                    return StatusCodes.BadAttributeIdInvalid;
                }

                var context = operationHandle.Transaction as DataTransactionHandle;

                // The same transaction rule as for reads applies: without a live
                // DataTransactionHandle there is no callback to report the result to.
                if (context == null || context.Done) { throw new ArgumentException("Transaction for NodeAttributeOperationHandle is not valid.", "nodeHandle"); }

                // write the data to the in memory model.
                StatusCode? result = Write(context.Context, operationHandle.NodeHandle, settings.IndexRange, settings.Value);

                // write async operation is required.
                if (result == null)
                {
                    // A null result from Write means nothing was written synchronously. Any handle
                    // that is not an in-memory node is queued with its WriteValue for later
                    // completion.
                    if (operationHandle.NodeHandle.Type != NodeHandleType.InMemoryNode)
                    {
                        // save the node operation context for later.
                        context.NodeHandles.Add(operationHandle);
                        context.Add(settings);

                        return StatusCodes.Good;
                    }

                    // In-memory nodes get a second attempt through WriteInternalPushNode, which is
                    // handed the transaction as well as the request context.
                    result = WriteInternalPushNode(context, context.Context, operationHandle, settings.IndexRange, settings.Value);

                    if (result == null)
                    {
                        // When WriteInternalPushNode also returns null, the method returns Good
                        // without calling the callback here.
                        return StatusCodes.Good;
                    }
                }

                // report that the write has completed.
                ((WriteCompleteEventHandler)context.Callback)(operationHandle, context.CallbackData, result.Value, false);

                // The callback receives the unwrapped status from whichever of the two write paths
                // produced it.
                return StatusCodes.Good;
            }
            finally
            {
                #region Tracing Code
                if (TraceBase<TraceServerInternalModuleInfo>.IncludeData)
                {
                    TraceBase<TraceServerInternalModuleInfo>.Data("<= BaseNodeManager.BeginWrite()");
                }
                #endregion
            }
        }

        #endregion

        #region Monitored Item Handling

        /// <summary>
        /// Begins the process to start monitoring the value of an attribute.
        /// </summary>
        /// <param name="operationHandle">The handle for the monitored item.</param>
        /// <param name="monitoredItemId">The monitored item id determined by the MinLoop.</param>
        /// <param name="settings">The monitoring settings.</param>
        /// <param name="callback">The callback.</param>
        /// <returns>StatusCode.</returns>
        public StatusCode BeginStartDataMonitoring(
            NodeAttributeOperationHandle operationHandle,
            uint monitoredItemId,
            MonitoredItemCreateRequest settings,
            DataChangeEventHandler callback)
        {
            #region Tracing Code
            // The NodeId in the trace is null-safe, so tracing cannot throw before the argument
            // checks below.
            if (TraceBase<TraceServerInternalModuleInfo>.IncludeProgramFlow)
            {
                TraceBase<TraceServerInternalModuleInfo>.ProgramFlow("=> BaseNodeManager.BeginStartMonitoring(NodeId={0})", operationHandle != null ? operationHandle.NodeId : NodeId.Null);
            }
            #endregion

            try
            {
                if (operationHandle == null) { throw new ArgumentNullException("nodeHandle"); }
                if (settings == null) { throw new ArgumentNullException("settings"); }

                // As with reads, only handles addressed to this IOManager are accepted.
                if (operationHandle.IOManager != this) { throw new ArgumentException("NodeAttributeOperationHandle passed to wrong IOManager", "nodeHandle"); }

                var context = operationHandle.Transaction as DataTransactionHandle;

                // A missing or finished transaction is thrown as an argument error, because
                // deferred state and the completion callback both depend on it.
                if (context == null || context.Done) { throw new ArgumentException("Transaction for NodeAttributeOperationHandle is not valid.", "nodeHandle"); }

                // check valid attribute.
                if (!Attributes.IsValid(settings.ItemToMonitor.AttributeId))
                {
                    // The attribute and index-range checks match BeginRead, but they read from
                    // ItemToMonitor inside the create request.
                    return StatusCodes.BadAttributeIdInvalid;
                }

                // sanity check the index range.
                if (settings.ItemToMonitor.AttributeId != Attributes.Value && !String.IsNullOrEmpty(settings.ItemToMonitor.IndexRange))
                {
                    // Monitoring a non-Value attribute with an index range fails here, before any
                    // item handle is created.
                    return StatusCodes.BadIndexRangeNoData;
                }

                // Encoding rules for monitoring are the same as for reads, so an encoding refused
                // here would also be refused by BeginRead.
                var result = ValidateDataEncoding(operationHandle.Transaction.Context, operationHandle.NodeHandle, settings.ItemToMonitor.DataEncoding);

                if (result.IsBad())
                {
                    return result;
                }

                // The new item handle pairs the node's handle with the caller-supplied id. The
                // same object goes to StartDataMonitoring and to the completion callback.
                var itemHandle = new MonitoredItemHandle(operationHandle.NodeHandle, monitoredItemId);

                // start to monitor the item.
                DataMonitoringResult reason = StartDataMonitoring(context.Context, itemHandle, settings, callback);

                // async operation required.
                if (reason == null)
                {
                    // save the monitored item operation context for later.
                    context.NodeHandles.Add(operationHandle);
                    // A deferred start records four things: the handle on NodeHandles, then the
                    // item id, the create request and the data-change callback, added to the
                    // transaction in that order.
                    context.Add(monitoredItemId);
                    context.Add(settings);
                    context.Add(callback);

                    return StatusCodes.Good;
                }

                // invoke callback.
                ((StartDataMonitoringCompleteEventHandler)context.Callback)(operationHandle, context.CallbackData, itemHandle, reason, false);
                // A non-null DataMonitoringResult is reported immediately, together with the
                // itemHandle built above, and Good is returned.
                return StatusCodes.Good;
            }
            finally
            {
                #region Tracing Code
                if (TraceBase<TraceServerInternalModuleInfo>.IncludeProgramFlow)
                {
                    TraceBase<TraceServerInternalModuleInfo>.ProgramFlow("<= BaseNodeManager.BeginStartMonitoring()");
                }
                #endregion
            }
        }

        /// <summary>
        /// Checks that the data encoding supplied is vaild for the node and server.
        /// </summary>
        /// <param name="context">The request context.</param>
        /// <param name="nodeHandle">The node handle.</param>
        /// <param name="dataEncoding">The data encoding.</param>
        /// <returns>StatusCode.</returns>
        protected virtual StatusCode ValidateDataEncoding(RequestContext context, NodeAttributeHandle nodeHandle, QualifiedName dataEncoding)
        {
            // no further checks required.
            if (QualifiedName.IsNull(dataEncoding))
            {
                // A null encoding means the default encoding, which is accepted for every node and
                // attribute.
                return StatusCodes.Good;
            }

            // data encodings can only be specified for data values.
            if (nodeHandle.AttributeId != Attributes.Value)
            {
                // Any non-null encoding on a non-Value attribute is refused. For example, "Default
                // Binary" on BrowseName gives BadDataEncodingInvalid.
                return StatusCodes.BadDataEncodingInvalid;
            }

            // data encodings can only be specified for structured types.
            if (nodeHandle.BrowseHandle != null)
            {
                // The Structure check only runs when the browse handle's UserData is a
                // VariableNode. Other handles go straight to the name checks.
                var variable = nodeHandle.BrowseHandle.UserData as VariableNode;

                // A variable whose DataType is not a subtype of Structure, such as an Int32
                // variable, refuses any explicit encoding.
                if (variable != null && !context.Server.TypeManager.IsTypeOf(variable.DataType, DataTypeIds.Structure))
                {
                    return StatusCodes.BadDataEncodingInvalid;
                }
            }

            // check for encodings known to the typeManager.
            if (dataEncoding.NamespaceIndex != 0)
            {
                // Only encodings in namespace 0 are recognized. A name in any other namespace is
                // reported as unsupported rather than invalid.
                return StatusCodes.BadDataEncodingUnsupported;
            }

            // The comparison is exact and case-sensitive. Only "Default Binary" and "Default XML"
            // pass; "default binary" or "Default JSON" return BadDataEncodingUnsupported.
            if (dataEncoding.Name != "Default Binary" && dataEncoding.Name != "Default XML")
            {
                return StatusCodes.BadDataEncodingUnsupported;
            }
            // all done.
            return StatusCodes.Good;
        }

        /// <summary>
        /// Begins the process to stop monitoring the value of an attribute.
        /// </summary>
        /// <param name="operationHandle">The handle for the monitored item.</param>
        /// <param name="settings">The updated monitoring settings.</param>
        /// <returns>StatusCode.</returns>
        public StatusCode BeginModifyDataMonitoring(
            MonitoredItemOperationHandle operationHandle,
            MonitoredItemModifyRequest settings)
        {
            #region Tracing Code
            // The entry trace includes the NodeId when a handle is present and NodeId.Null
            // otherwise.
            if (TraceBase<TraceServerInternalModuleInfo>.IncludeProgramFlow)
            {
                TraceBase<TraceServerInternalModuleInfo>.ProgramFlow("=> BaseNodeManager.BeginModifyDataMonitoring(NodeId={0})", operationHandle != null ? operationHandle.NodeId : NodeId.Null);
            }
            #endregion

            try
            {
                if (operationHandle == null) { throw new ArgumentNullException("itemHandle"); }

                if (settings == null) { throw new ArgumentNullException("settings"); }

                // A MonitoredItemOperationHandle must also belong to this IOManager.
                if (operationHandle.IOManager != this) { throw new ArgumentException("MonitoredItemOperationHandle passed to wrong IOManager", "itemHandle"); }

                var context = operationHandle.Transaction as DataTransactionHandle;

                // The same transaction rule as for the other Begin methods applies to
                // monitored-item handles.
                if (context == null || context.Done)
                {
                    throw new ArgumentException("Transaction for MonitoredItemOperationHandle is not valid.", "itemHandle");
                }

                // change the monitoring settings.
                DataMonitoringResult reason = ModifyDataMonitoring(context.Context, operationHandle.ItemHandle, settings);

                // async operation is required to change the setup.
                if (reason == null)
                {
                    // save the monitored item operation context for later.
                    context.ItemHandles.Add(operationHandle);
                    // Modify acts on an existing item, so its handle is queued on ItemHandles
                    // rather than NodeHandles, with the modify request added after it.
                    context.Add(settings);

                    return StatusCodes.Good;
                }

                // invoke callback.
                ((ModifyDataMonitoringCompleteEventHandler)context.Callback)(operationHandle, context.CallbackData, reason, false);
                // A non-null DataMonitoringResult from ModifyDataMonitoring completes the modify
                // at once through the callback.
                return StatusCodes.Good;
            }
            finally
            {
                #region Tracing Code
                if (TraceBase<TraceServerInternalModuleInfo>.IncludeProgramFlow)
                {
                    TraceBase<TraceServerInternalModuleInfo>.ProgramFlow("<= BaseNodeManager.BeginModifyDataMonitoring()");
                }
                #endregion
            }
        }

        /// <summary>
        /// Begins the process to stop monitoring the value of an attribute.
        /// </summary>
        /// <param name="operationHandle">The handle for the monitored item.</param>
        /// <returns>StatusCode.</returns>
        public StatusCode BeginStopDataMonitoring(MonitoredItemOperationHandle operationHandle)
        {
            #region Tracing Code
            if (TraceBase<TraceServerInternalModuleInfo>.IncludeProgramFlow)
            {
                TraceBase<TraceServerInternalModuleInfo>.ProgramFlow("=> BaseNodeManager.BeginStartMonitoring(NodeId={0})", operationHandle != null ? operationHandle.NodeId : NodeId.Null);
            }
            #endregion

            try
            {
                // Stop takes no settings, so the handle is the only argument checked for null.
                if (operationHandle == null) { throw new ArgumentNullException("itemHandle"); }

                if (operationHandle.IOManager != this) { throw new ArgumentException("NodeAttributeOperationHandle passed to wrong IOManager", "itemHandle"); }

                var context = operationHandle.Transaction as DataTransactionHandle;

                // Stopping still requires a live transaction, because the result is only ever
                // reported through its callback.
                if (context == null || context.Done)
                {
                    throw new ArgumentException("Transaction for MonitoredItemOperationHandle is not valid.", "itemHandle");
                }

                // stop monitoring the item.
                StatusCode? result = StopDataMonitoring(context.Context, operationHandle.ItemHandle);

                // async operation required.
                if (result == null)
                {
                    // save the monitored item operation context for later.
                    context.ItemHandles.Add(operationHandle);

                    // A deferred stop records only the item handle; no further settings are
                    // queued.
                    return StatusCodes.Good;
                }

                // invoke callback.
                ((StopMonitoringCompleteEventHandler)context.Callback)(operationHandle, context.CallbackData, result.Value, false);
                // The nullable status from StopDataMonitoring is unwrapped only on this path,
                // where it is known to be non-null.
                return StatusCodes.Good;
            }
            finally
            {
                #region Tracing Code
                if (TraceBase<TraceServerInternalModuleInfo>.IncludeProgramFlow)
                {
                    TraceBase<TraceServerInternalModuleInfo>.ProgramFlow("<= BaseNodeManager.BeginStartMonitoring()");
                }
                #endregion
            }
        }

        /// <summary>
        /// Begins the process to modify the sampling and reporting modes of the monitored item.
        /// </summary>
        /// <param name="operationHandle">The handle for the monitored item.</param>
        /// <param name="monitoringMode">The monitoring mode.</param>
        /// <param name="parameters">The monitoring settings.</param>
        /// <returns>StatusCode.</returns>
        public StatusCode BeginSetDataMonitoringMode(
            MonitoredItemOperationHandle operationHandle,
            MonitoringMode monitoringMode,
            MonitoringParameters parameters)
        {
            #region Tracing Code
            if (TraceBase<TraceServerInternalModuleInfo>.IncludeProgramFlow)
            {
                TraceBase<TraceServerInternalModuleInfo>.ProgramFlow("=> BaseNodeManager.BeginSetDataMonitoringMode(NodeId={0})", operationHandle != null ? operationHandle.NodeId : NodeId.Null);
            }
            #endregion

            try
            {
                if (operationHandle == null) { throw new ArgumentNullException("itemHandle"); }

                // The mode must lie within the enum range from Disabled to Reporting. Out-of-range
                // values are thrown rather than returned as a status.
                if (monitoringMode < MonitoringMode.Disabled || monitoringMode > MonitoringMode.Reporting) { throw new ArgumentNullException("monitoringMode"); }

                if (operationHandle.IOManager != this) { throw new ArgumentException("MonitoredItemOperationHandle passed to wrong IOManager", "itemHandle"); }

                var context = operationHandle.Transaction as DataTransactionHandle;

                // A missing or Done transaction is thrown before SetDataMonitoringMode is called,
                // so the item's mode is not changed.
                if (context == null || context.Done)
                {
                    throw new ArgumentException("Transaction for MonitoredItemOperationHandle is not valid.", "itemHandle");
                }

                // change the monitoring mode.
                StatusCode? result = SetDataMonitoringMode(context.Context, operationHandle.ItemHandle, monitoringMode, parameters);

                // async operation is required to save new mode.
                if (result == null)
                {
                    // save the monitored item operation context for later.
                    context.ItemHandles.Add(operationHandle);
                    // The mode and then the parameters are queued after the handle. The parameters
                    // are not null-checked here, so a null is passed to SetDataMonitoringMode and
                    // queued as it is.
                    context.Add(monitoringMode);
                    context.Add(parameters);

                    return StatusCodes.Good;
                }

                // invoke callback.
                ((SetMonitoringModeCompleteEventHandler)context.Callback)(operationHandle, context.CallbackData, result.Value, false);
                // On synchronous completion, the unwrapped status from SetDataMonitoringMode is
                // handed to the callback.
                return StatusCodes.Good;
            }
            finally
            {
                #region Tracing Code
                if (TraceBase<TraceServerInternalModuleInfo>.IncludeProgramFlow)
                {
                    TraceBase<TraceServerInternalModuleInfo>.ProgramFlow("<= BaseNodeManager.BeginSetDataMonitoringMode()");
                }
                #endregion
            }
        }

        #endregion

        #region Data Handling

        /// <summary>
        /// Called to complete Read operations that cannot be completed synchronously.
        /// </summary>
        /// <param name="transaction">The transaction.</param>
        protected virtual void FinishReadTransaction(TransactionHandle transaction)
        {
            // The cast relies on the Begin methods, which only queue work on a
            // DataTransactionHandle.
            var context = (DataTransactionHandle)transaction;

            // NodeHandles and the ReadValueId list were filled in step by BeginRead, so passing
            // them together keeps each handle aligned with its settings.
            this.Read(transaction.Context, transaction, context.NodeHandles, context.GetList<ReadValueId>());
        }

        /// <summary>
        /// Reads the value for the node handle.
        /// </summary>
        /// <param name="context">The request context.</param>
        /// <param name="nodeHandle">The node handle.</param>
        /// <param name="indexRange">The index range.</param>
        /// <param name="dataEncoding">The data encoding.</param>
        /// <returns>The data value.</returns>
        protected virtual DataValue Read(
            RequestContext context,
            NodeAttributeHandle nodeHandle,
            string indexRange,
            QualifiedName dataEncoding)
        {
            try
            {
                // External and in-memory handles share the in-memory path, which reads from the
                // Node held in the handle's UserData.
                if (nodeHandle.Type == NodeHandleType.ExternalNode || nodeHandle.Type == NodeHandleType.InMemoryNode)
                {
                    return ReadInMemoryNode(context, nodeHandle, indexRange, dataEncoding);
                }

                if (nodeHandle.Type == NodeHandleType.MappedNode)
                {
                    // Mapped handles are read by ReadMappedNode.
                    return ReadMappedNode(context, nodeHandle, indexRange, dataEncoding);
                }

                // Any other handle type yields null, which BeginRead takes as a signal to defer
                // the read onto the transaction.
                return null;
            }
            catch (Exception e)
            {
                // An exception becomes a DataValue carrying a status built from that exception. A
                // failing node read therefore completes through the callback instead of escaping
                // BeginRead.
                return new DataValue(new StatusCode(e));
            }
        }

        /// <summary>
        /// Reads the values for the attributes that were specified.
        /// </summary>
        /// <param name="context">The context.</param>
        /// <param name="transaction">The transaction.</param>
        /// <param name="operationHandles">The operation handles.</param>
        /// <param name="settings">The settings.</param>
        protected virtual void Read(
            RequestContext context,
            TransactionHandle transaction,
            IList<NodeAttributeOperationHandle> operationHandles,
            IList<ReadValueId> settings)
        {
            // This virtual default answers every queued read with BadNodeIdUnknown through the
            // transaction callback.
            var dt = (DataTransactionHandle)transaction;

            // The loop count comes from operationHandles, while the handle passed to the callback
            // is taken from the transaction's NodeHandles at the same position.
            // FinishReadTransaction passes that same list as operationHandles.
            for (int ii = 0; ii < operationHandles.Count; ii++)
            {
                // invoke callback.
                ((ReadCompleteEventHandler)transaction.Callback)(dt.NodeHandles[ii], dt.CallbackData, new DataValue() { StatusCode = StatusCodes.BadNodeIdUnknown }, false);
            }

        }
        #endregion

        #region Protected Members

        /// <summary>
        /// Determines whether [can pass attribute access checks] [the specified context].
        /// </summary>
        /// <param name="context">The context.</param>
        /// <param name="node">The node.</param>
        /// <param name="browseCheck">if set to <c>true</c> [browse check].</param>
        /// <param name="statusCode">The status code.</param>
        /// <returns><c>true</c> if [can pass attribute access checks] [the specified context]; otherwise, <c>false</c>.</returns>
        protected bool CannotPassNodeAccessChecks(RequestContext context, Node node, bool browseCheck, out StatusCode statusCode)
        {
            // Returns true when access must be refused, with the reason in statusCode. False means
            // the caller may continue, and statusCode stays Good.
            statusCode = StatusCodes.Good;

            // The server's default request context bypasses access restrictions completely.
            if (context == Server.DefaultRequestContext)
            {
                return false;
            }

            AccessRestrictionType accessRestrictions;
            // A node for which TryGetAccessRestriction finds nothing passes this check.
            if (TryGetAccessRestriction(node, out accessRestrictions))
            {
                if (browseCheck)
                {
                    // For browse-style checks, restrictions only apply when the
                    // ApplyRestrictionsToBrowse flag is set. Without that flag the node passes
                    // even if the context would fail the restriction.
                    if ((accessRestrictions & AccessRestrictionType.ApplyRestrictionsToBrowse) == 0)
                    {
                        return false;
                    }
                }

                // When the request context does not satisfy the restriction flags, the refusal is
                // reported as BadSecurityModeInsufficient.
                if (!context.EvaluateAccessRestriction(accessRestrictions))
                {
                    statusCode = StatusCodes.BadSecurityModeInsufficient;
                    return true;
                }
            }

            return false;
        }

        /// <summary>
        /// Determines whether [can pass attribute access checks] [the specified context].
        /// </summary>
        /// <param name="context">The context.</param>
        /// <param name="nodeHandle">The node handle.</param>
        /// <param name="accessMask">The access mask.</param>
        /// <param name="statusCode">The status code.</param>
        /// <returns><c>true</c> if [can pass attribute access checks] [the specified context]; otherwise, <c>false</c>.</returns>
        public bool CannotPassNodeAccessChecks(RequestContext context, NodeAttributeHandle nodeHandle, UserAccessMask accessMask, out StatusCode statusCode)
        {
            // The node comes from the browse handle's UserData. If it is absent or not a Node, the
            // restriction step is skipped and only the user access manager is consulted.
            var node = nodeHandle.BrowseHandle?.UserData as Node;
            if (node != null)
            {
                // The restriction check uses browseCheck false, so restrictions apply whether or
                // not the ApplyRestrictionsToBrowse flag is set.
                if (CannotPassNodeAccessChecks(context, node, false, out statusCode))
                {
                    return true;
                }
            }

            // A handle without a UserAccessManager passes this step. With one, lacking any bit of
            // the requested mask gives BadUserAccessDenied.
            if (nodeHandle.UserAccessManager != null && !nodeHandle.UserAccessManager.HasAccess(context, nodeHandle, accessMask))
            {
                statusCode = StatusCodes.BadUserAccessDenied;
                return true;
            }

            // statusCode is reset to Good on success, because the out value from the restriction
            // check above is discarded on this path.
            statusCode = StatusCodes.Good;
            return false;
        }
        #endregion

        #region InMemory Node Implementation

        /// <summary>
        /// Reads a value from a in-memory node.
        /// </summary>
        /// <param name="context">The context.</param>
        /// <param name="nodeHandle">The node handle.</param>
        /// <param name="indexRange">The index range.</param>
        /// <param name="dataEncoding">The data encoding.</param>
        /// <returns>The data value.</returns>
        private DataValue ReadInMemoryNode(
            RequestContext context,
            NodeAttributeHandle nodeHandle,
            string indexRange,
            QualifiedName dataEncoding)
        {
            #region Tracing Code
            // Tracing here uses TraceServerModuleInfo, not the internal module used by the Begin
            // methods.
            if (TraceBase<TraceServerModuleInfo>.IncludeData)
            {
                TraceBase<TraceServerModuleInfo>.Data("=> BaseNodeManager.ReadInMemoryNode({0}", nodeHandle);
            }
            #endregion

            try
            {
                // find the node.
                var node = nodeHandle.UserData as Node;

                // The node is taken from the handle's own UserData, unlike the access checks,
                // which look at BrowseHandle.UserData.
                if (node == null)
                {
                    return new DataValue(StatusCodes.BadNodeIdUnknown);
                }

                // flag to indicate the read operation succeeded.
                if (!Attributes.IsValid(node.NodeClass, nodeHandle.AttributeId))
                {
                    // The attribute must be valid for the node's NodeClass, otherwise
                    // BadAttributeIdInvalid is returned before any access check.
                    return new DataValue(StatusCodes.BadAttributeIdInvalid);
                }

                // Checks differ by attribute. Value needs the CurrentRead bit and user Read
                // access, RolePermissions needs ReadRolePermissions, and every other attribute is
                // checked like browsing.
                if (nodeHandle.AttributeId == Attributes.Value)
                {
                    if (node is VariableNode variable)
                    {
                        // The variable's AccessLevel is tested first, so a variable without
                        // CurrentRead returns BadNotReadable before any user check. For a Value
                        // read on any other node class, no check runs in this branch.
                        if ((variable.AccessLevel & AccessLevels.CurrentRead) == 0)
                        {
                            return new DataValue(StatusCodes.BadNotReadable);
                        }

                        if (CannotPassNodeAccessChecks(context, nodeHandle, UserAccessMask.Read, out var statusCode))
                        {
                            return new DataValue(statusCode);
                        }
                    }
                }
                else if (nodeHandle.AttributeId == Attributes.RolePermissions)
                {
                    // RolePermissions uses the non-browse form of the restriction check, so a
                    // restriction applies even without ApplyRestrictionsToBrowse.
                    if (CannotPassNodeAccessChecks(context, node, false, out var statusCode))
                    {
                        return new DataValue(statusCode);
                    }

                    if (nodeHandle.UserAccessManager != null && !nodeHandle.UserAccessManager.HasAccess(context, nodeHandle, UserAccessMask.ReadRolePermissions))
                    {
                        return new DataValue(StatusCodes.BadUserAccessDenied);
                    }
                }
                else
                {
                    // All remaining attributes use the browse form of the restriction check, so
                    // restrictions without ApplyRestrictionsToBrowse do not block them.
                    if (CannotPassNodeAccessChecks(context, node, true, out var statusCode))
                    {
                        return new DataValue(statusCode);
                    }

                    // DisableAttributeReadAccessCheck turns off the per-user Browse check for
                    // these attributes. The default request context and handles without a
                    // UserAccessManager also skip it.
                    if (!DisableAttributeReadAccessCheck)
                    {
                        if (context != Server.DefaultRequestContext)
                        {
                            if (nodeHandle.UserAccessManager != null)
                            {
                                if (!nodeHandle.UserAccessManager.HasAccess(context, nodeHandle, UserAccessMask.Browse))
                                {
                                    return new DataValue(StatusCodes.BadUserAccessDenied);
                                }
                            }
                        }
                    }
                }

                // userAccessLevel stays 0 for other attributes; it is only used by the
                // UserAccessLevel adjustment further down.
                byte userAccessLevel = 0;

                if (nodeHandle.AttributeId == Attributes.UserAccessLevel)
                {
                    // The user's level is obtained before InMemoryNodeReadStarted and before the
                    // lock is taken.
                    userAccessLevel = GetUserAccessLevel(context, nodeHandle.NodeId);
                }

                // allow the node to refresh the value.
                InMemoryNodeReadStarted(context, nodeHandle, node);

                // Holding m_lock across the node read and all adjustments keeps value, status and
                // timestamp consistent against other code that takes the same lock.
                lock (m_lock)
                {
                    // get the actual value.
                    var value = new Variant();

                    StatusCode statusCode;
                    // With no channel context the encoding falls back to Binary. Otherwise the
                    // channel's message encoding is passed to node.Read.
                    RequestEncoding encoding = context.ChannelContext == null ? RequestEncoding.Binary : context.ChannelContext.MessageEncoding;

                    // get the original value.
                    switch (nodeHandle.AttributeId)
                    {
                        case Attributes.UserAccessLevel:
                        {
                            // UserAccessLevel is read from AccessLevel, and it is narrowed for the
                            // user in the second switch.
                            statusCode = node.Read(context.PreferredLocales, Attributes.AccessLevel, encoding, out value);
                            break;
                        }

                        case Attributes.UserExecutable:
                        {
                            // UserExecutable is read from Executable and is cleared below if the
                            // user may not call the node.
                            statusCode = node.Read(context.PreferredLocales, Attributes.Executable, encoding, out value);
                            break;
                        }

                        case Attributes.UserRolePermissions:
                        {
                            // UserRolePermissions has no stored value to read; it is built
                            // entirely in the second switch.
                            statusCode = StatusCodes.Good;
                            break;
                        }

                        default:
                        {
                            statusCode = node.Read(context.PreferredLocales, nodeHandle.AttributeId, encoding, out value);
                            break;
                        }
                    }

                    // check for read errors.
                    if (StatusCode.IsBad(statusCode))
                    {
                        // A bad read status ends the operation with a DataValue that carries only
                        // that status.
                        return new DataValue(statusCode);
                    }

                    // perform any fix ups required.
                    DataValue dv = null;

                    switch (nodeHandle.AttributeId)
                    {
                        case Attributes.UserAccessLevel:
                        {
                            // The user's effective level is the bitwise AND of the node's
                            // AccessLevel and the user's level. For example, 0x03 and 0x01 give
                            // 0x01, and a user level of 0 always gives 0.
                            value = (byte)(value.ToByte() & userAccessLevel);
                            break;
                        }

                        case Attributes.UserExecutable:
                        {
                            // A node whose Executable is false stays false without further checks.
                            // A true value is cleared when restrictions fail or the Call
                            // permission is missing.
                            bool adminRequired = value.ToBoolean();

                            // Because of short-circuit evaluation, HasAccess is only consulted
                            // when the restriction check passes.
                            if (adminRequired && (CannotPassNodeAccessChecks(context, node, false, out statusCode) || !HasAccess(context, node, PermissionTypeDataType.Call)))
                            {
                                adminRequired = false;
                            }

                            value = adminRequired;
                            break;
                        }
                        case Attributes.UserRolePermissions:
                        {
                            // use the roles stored on the node if they have been set.
                            RolePermissionTypeCollection roles = node.RolePermissions;

                            // check for roles specified for the namespace.
                            if (!node.IsRolePermissionsSet)
                            {
                                // Without role permissions on the node, the namespace defaults are
                                // used. If neither exists, dv is set to BadAttributeIdInvalid, and
                                // the break keeps it from being overwritten below.
                                if (!TryGetDefaultRolePermissionsValue(node.NodeId.NamespaceIndex, out roles))
                                {
                                    dv = new DataValue(StatusCodes.BadAttributeIdInvalid);
                                    break;
                                }
                            }

                            // filter the roles based on the users current roles.
                            var permissions = new List <RolePermissionType>();

                            // For each role the user holds, the first entry whose RoleId maps
                            // through EffectiveRoleConfigurations to a configuration with that Id
                            // is kept. For example, user roles {5,7} against entries resolving to
                            // 5 and 9 keep only the entry for 5.
                            foreach (uint userRole in context.RoleIds)
                            {
                                foreach (RolePermissionType roleDefaultPermission in roles)
                                {
                                    // must convert BrowseName to RoleIdentity.
                                    if (m_server.EffectiveRoleConfigurations.TryGetValue(roleDefaultPermission.RoleId, out var roleModel))
                                    {
                                        // Entries whose RoleId has no effective configuration
                                        // never match any user role.
                                        if (roleModel.Id == userRole)
                                        {
                                            permissions.Add(roleDefaultPermission);
                                            break;
                                        }
                                    }
                                }
                            }

                            // The result is an ExtensionObject array, which is empty when the user
                            // holds no matching role.
                            value = new Variant(permissions, TypeInfo.Arrays.ExtensionObject);
                            break;
                        }
                        case Attributes.Value:
                        {
                            // The source timestamp defaults to now and is replaced by the
                            // variable's Timestamp unless that is DateTime.MinValue.
                            var timestamp = DateTime.UtcNow;
                            statusCode = StatusCodes.Good;

                            // check the status code.
                            var variable = node as VariableNode;
                            var variableType = node as VariableTypeNode;

                            if (variable != null)
                            {
                                // A VariableNode's stored StatusCode becomes the value's status.
                                // VariableType nodes keep Good.
                                statusCode = variable.StatusCode;
                                if (variable.Timestamp != DateTime.MinValue)
                                {
                                    timestamp = variable.Timestamp;
                                }
                            }

                            if (StatusCode.IsBad(statusCode))
                            {
                                // A bad status drops the value to Null, whatever was read.
                                value = Variant.Null;
                            }
                            else if (value.DataType == BuiltInType.Null)
                            {
                                // A null value is left as it is only when the declared data type
                                // is BaseDataType. For any other type, including nodes that are
                                // neither variables nor variable types, the branch below runs.
                                if ((variable != null ? variable.DataType : variableType != null ? variableType.DataType : null) != DataTypeIds.BaseDataType)
                                {
                                    if (statusCode == StatusCodes.Good)
                                    {
                                        // With exactly Good, the status is replaced by the fixed
                                        // code shown here and the value stays null.
                                        statusCode = (StatusCode)0x80F00000u;
                                    }
                                    else
                                    {
                                        // For any other non-bad status, the declared built-in type
                                        // and ValueRank are looked up so a placeholder value can
                                        // be built.
                                        TypeInfo typeInfo = null;
                                        if (variable != null)
                                        {
                                            typeInfo = new TypeInfo(TypeUtils.GetBuiltInType(variable.DataType, m_server.TypeManager), variable.ValueRank);
                                        }
                                        else if (variableType != null)
                                        {
                                            typeInfo = new TypeInfo(TypeUtils.GetBuiltInType(variableType.DataType, m_server.TypeManager), variableType.ValueRank);
                                        }

                                        // Only scalar value types get a default. For example, a
                                        // scalar Int32 variable reports TypeUtils' default for
                                        // Int32, while arrays stay null.
                                        if (typeInfo != null && TypeUtils.IsValueType(typeInfo.BuiltInType) && typeInfo.ValueRank == ValueRanks.Scalar)
                                        {
                                            value = new Variant(
                                                TypeUtils.GetDefaultValue(typeInfo.BuiltInType),
                                                typeInfo);
                                        }
                                    }
                                }
                            }

                            // Only the Value attribute gets a status and a source timestamp. Other
                            // attributes receive just a ServerTimestamp in the block further down.
                            dv = new DataValue()
                            {
                                WrappedValue = value,
                                StatusCode = statusCode,
                                SourceTimestamp = timestamp,
                                ServerTimestamp = DateTime.UtcNow
                            };

                            // ApplyIndexRangeAndEncoding only runs when a range or encoding was
                            // requested, so a plain read keeps dv as built.
                            if (!String.IsNullOrEmpty(indexRange) || !QualifiedName.IsNull(dataEncoding))
                            {
                                dv = ApplyIndexRangeAndEncoding(nodeHandle, dv, indexRange, dataEncoding);
                            }

                            break;
                        }
                    }

                    // dv is still null here for every attribute except Value and the
                    // UserRolePermissions case with no role permissions.
                    if (dv == null)
                    {
                        dv = new DataValue()
                        {
                            WrappedValue = value,
                            ServerTimestamp = DateTime.UtcNow
                        };
                    }

                    // Every result built under the lock passes through Translate, so LocalizedText
                    // values come back in the caller's preferred locales.
                    dv = Translate(context, dv);
                    return dv;
                }
            }
            #region Tracing Code
            finally
            {
                if (TraceBase<TraceServerModuleInfo>.IncludeData)
                {
                    TraceBase<TraceServerModuleInfo>.Data("<= BaseNodeManager.ReadInMemoryNode({0}", nodeHandle);
                }
            }
            #endregion
        }

        /// <summary>
        /// Translates a data values wrapped value from a collection of locale IDs to an IList
        /// of LocalizedText.
        /// </summary>
        /// <param name="context">The context.</param>
        /// <param name="dv">The dv.</param>
        /// <returns>The translated data value.</returns>
        protected virtual DataValue Translate(RequestContext context, DataValue dv)
        {
            // Only LocalizedText values are changed; every other type is returned untouched.
            if (dv.WrappedValue.DataType == BuiltInType.LocalizedText)
            {
                // A scalar is replaced with the TranslationManager's result for the context's
                // PreferredLocales; a null text is left unchanged.
                if (dv.WrappedValue.ValueRank == ValueRanks.Scalar)
                {
                    var text = (LocalizedText)dv.Value;

                    if (text != null)
                    {
                        dv.WrappedValue = Server.TranslationManager.Translate(context.PreferredLocales, text);
                    }
                }
                else if (dv.WrappedValue.ValueRank == ValueRanks.OneDimension)
                {
                    // A one-dimensional array is translated element by element into a new array,
                    // which replaces the wrapped value. Values of higher rank pass through
                    // untranslated.
                    var text = (LocalizedText[])dv.Value;

                    if (text != null)
                    {
                        var copy = new LocalizedText[text.Length];
                        for (int ii = 0; ii < text.Length; ii++)
                        {
                            copy[ii] = Server.TranslationManager.Translate(context.PreferredLocales, text[ii]);
                        }
                        dv.WrappedValue = copy;
                    }
                }
            }

            // The same DataValue instance is returned, with its wrapped value replaced when
            // translation applied.
            return dv;
        }
        #endregion
    }
}
