using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using NormeTra.UaBase;

namespace NormeTra.UaServer
{
    // Methods of BaseNodeManager that are related to monitored items.
    public partial class BaseNodeManager
    {
        #region Data Monitoring

        #region Protected Methods

        /// <summary>
        /// Starts monitoring a sampled variable.
        /// </summary>
        /// <param name="context">The context for the request.</param>
        /// <param name="itemHandle">The handle that was assigned to the monitored item when the transaction started.</param>
        /// <param name="request">A request containing the arguments to use when creating to monitored item.</param>
        /// <param name="callback">A callback to invoke when data changes are reported.</param>
        /// <param name="result">The result object for the operation.</param>
        protected DataMonitoringResult StartDataMonitoringSampledNode(RequestContext context, MonitoredItemHandle itemHandle, MonitoredItemCreateRequest request, DataChangeEventHandler callback, DataMonitoringResult result)
        {
            // create the sampling manager if it does not exist.
            if (m_samplingManager == null)
            {
                // The sampling manager is created on first use. Start, modify, stop and set-mode
                // on a sampled node can each be the first call to need it, so every one of those
                // paths repeats this check.
                m_samplingManager = new DataSamplingManager(m_server);
            }

            // cannot sample faster than the variable sampling interval.
            NodeAttributeHandle nodeHandle;
            // The node's MinimumSamplingInterval attribute sets a floor for the requested
            // interval. If the handle cannot be obtained, the request keeps the interval the
            // client asked for.
            StatusCode error = GetNodeHandle(context, itemHandle.NodeId, Attributes.MinimumSamplingInterval, out nodeHandle);

            if (error.IsGood())
            {
                double readValue = Read(context, nodeHandle, null, null).GetValue(0.0);

                // A minimum of zero or less sets no floor, so the request is left unchanged.
                if (readValue > 0)
                {
                    // For example, a request for 100 ms on a node with a 250 ms minimum becomes
                    // 250 ms. A request for 500 ms stays at 500 ms.
                    if (request.RequestedParameters.SamplingInterval < readValue)
                    {
                        // The request itself is raised, not only the reported result, so the
                        // sampling manager below starts from the floored interval.
                        result.RevisedSamplingInterval = request.RequestedParameters.SamplingInterval = readValue;
                    }
                }
            }

            // create monitored item.
            CreateSampledDataMonitoredItem(context, itemHandle, request, callback);

            // read the initial value.
            DataValue initialValue = Read(context, itemHandle.NodeHandle, request.ItemToMonitor.IndexRange, request.ItemToMonitor.DataEncoding);

            // start sampling.
            double revisedSamplingInterval = m_samplingManager.StartMonitoring(context, itemHandle, request, callback);

            // The sampling manager's interval replaces the reported one only when it is not
            // shorter than the request. With a request of 250 ms, a returned 1000 ms is reported
            // as 1000 ms. A returned 100 ms leaves the result as set above.
            if (revisedSamplingInterval >= request.RequestedParameters.SamplingInterval)
            {
                result.RevisedSamplingInterval = revisedSamplingInterval;
            }

            // report initial value.
            if (initialValue != null)
            {
                // An exception from the subscriber's callback is logged and swallowed, so the item
                // still counts as created and the result is returned.
                try
                {
                    // The item is registered and sampling has started before this first report.
                    // The value sent here is the one read before sampling began.
                    callback(context, itemHandle, initialValue, false);
                }
                catch (Exception e)
                {
                    TraceBase<TraceServerInternalModuleInfo>.Error(e, "Unexpected error reporting initial value.");
                }
            }

            return result;
        }

        /// <summary>
        /// Called when a complete set of modify requests has been accumulated in a transaction.
        /// </summary>
        protected virtual void FinishModifyDataMonitoringTransaction(TransactionHandle transaction)
        {
            // The transaction must be a DataTransactionHandle, because its item handles and queued
            // modify requests are read from it.
            DataTransactionHandle dataTransaction = transaction as DataTransactionHandle;

            // apply all of the changes.
            ModifyDataMonitoring(
                transaction.Context,
                transaction,
                dataTransaction.ItemHandles,
                dataTransaction.GetList<MonitoredItemModifyRequest>());
        }

        /// <summary>
        /// Modifies the sampling parameters for a monitored item.
        /// </summary>
        /// <param name="context">The context for the request.</param>
        /// <param name="itemHandle">The handle that was assigned to the monitored item when the transaction started.</param>
        /// <param name="settings">The settings to use to monitored item.</param>
        /// <returns>The result of the operation. A result that is not <c>null</c> indicates that the operation is complete.</returns>
        protected virtual DataMonitoringResult ModifyDataMonitoring(RequestContext context, MonitoredItemHandle itemHandle, MonitoredItemModifyRequest settings)
        {
            // validates the request using the information in the node handle.
            DataMonitoringResult result = Server.ValidateDataMonitoringRequest(context, itemHandle.NodeHandle, null, settings.RequestedParameters, null);

            // A validation failure returns before anything changes, so the monitored item keeps
            // its previous settings.
            if (result.StatusCode.IsBad())
            {
                return result;
            }

            // modify monitoring for an in memory node.
            if (itemHandle.NodeHandle.Type == NodeAttributesType.InMemory ||
                itemHandle.NodeHandle.Type == NodeAttributesType.AddressSpaceWrapper)
            {
                return ModifyDataMonitoringInMemoryNode(context, itemHandle, settings, result);
            }

            // monitor sampled node.
            if (itemHandle.NodeHandle.Type == NodeAttributesType.Variable ||
                itemHandle.NodeHandle.Type == NodeAttributesType.VariableWrapper)
            {
                return ModifyDataMonitoringSampledNode(context, itemHandle, settings, result);
            }

            // For any other node type the result is null, which the contract above treats as not
            // completed here.
            return null;
        }

        /// <summary>
        /// An optional method that sets the sampling parameters for a set of monitored items.
        /// </summary>
        /// <param name="context">The context for the request.</param>
        /// <param name="transaction">The transaction that groups together the set of requests.</param>
        /// <param name="operationHandles">The opaque handles for the monitored items.</param>
        /// <param name="settings">The settings to use to monitored item.</param>
        /// <remarks>
        /// If the server manager exposes items that need to be monitored as a block then this method can be implemented to accomplish this.
        /// The caller is only required to signal completion using the callback method provided in <paramref name="transaction"/>.
        /// </remarks>
        protected virtual void ModifyDataMonitoring(RequestContext context, TransactionHandle transaction, IList<MonitoredItemOperationHandle> operationHandles, IList<MonitoredItemModifyRequest> settings)
        {
            // The base block implementation changes nothing and reports BadNodeIdUnknown for every
            // item. Subclasses override it to handle items as a block. Any other transaction type
            // throws on this cast.
            DataTransactionHandle dataTransaction = (DataTransactionHandle)transaction;

            // modify sampling parameters of sampled nodes.
            for (int ii = 0; ii < dataTransaction.NodeHandles.Count; ii++)
            {
                // sampling manager could not modify any monitored items:
                ((ModifyDataMonitoringCompleteEventHandler)transaction.Callback)(operationHandles[ii], dataTransaction.CallbackData, new DataMonitoringResult() { StatusCode = StatusCodes.BadNodeIdUnknown }, false);
            }
        }

        /// <summary>
        /// Modifies the sampling parameters for an monitored item to an in memory node owned by the node manager.
        /// </summary>
        /// <param name="context">The context for the request.</param>
        /// <param name="itemHandle">The handle that was assigned to the monitored item when the transaction started.</param>
        /// <param name="settings">The settings to use to monitored item.</param>
        /// <param name="result">The result object for the operation.</param>
        private DataMonitoringResult ModifyDataMonitoringInMemoryNode(RequestContext context, MonitoredItemHandle itemHandle, MonitoredItemModifyRequest settings, DataMonitoringResult result)
        {
            // Passing null as the mode keeps the current monitoring mode, so only the sampling
            // interval changes.
            DataMonitoredItem monitoredItem = ModifyDataMonitoredItem(context, itemHandle, null, settings.RequestedParameters.SamplingInterval);

            // The revised interval is the one actually stored on the item, after the node's
            // minimum sampling interval has been applied.
            result.RevisedSamplingInterval = monitoredItem.SamplingInterval;
            return result;
        }

        /// <summary>
        /// Modifies the sampling parameters of a monitored item for a sampled variable.
        /// </summary>
        /// <param name="context">The context for the request.</param>
        /// <param name="itemHandle">The handle that was assigned to the monitored item when the transaction started.</param>
        /// <param name="settings">The settings to use to monitored item.</param>
        /// <param name="result">The result object for the operation.</param>
        private DataMonitoringResult ModifyDataMonitoringSampledNode(RequestContext context, MonitoredItemHandle itemHandle, MonitoredItemModifyRequest settings, DataMonitoringResult result)
        {
            // create the sampling manager if it does not exist.
            if (m_samplingManager == null)
            {
                m_samplingManager = new DataSamplingManager(m_server);
            }

            // limit sampling interval to minimum sampling interval if the node supports it
            NodeAttributeHandle nodeHandle = itemHandle.NodeHandle;
            // The floor applies only to the Value attribute, and only when the browse handle
            // carries a VariableNode. For example, 50 ms against a 200 ms minimum becomes 200 ms,
            // and 500 ms stays 500 ms.
            if (Attributes.Value == nodeHandle.AttributeId)
            {
                VariableNode node = nodeHandle.BrowseHandle.UserData as VariableNode;
                if (null != node)
                {
                    var minimumSamplingInterval = node.MinimumSamplingInterval;
                    // The request is changed in place before it reaches the sampling manager.
                    settings.RequestedParameters.SamplingInterval = Math.Max(settings.RequestedParameters.SamplingInterval, minimumSamplingInterval);
                }
            }

            // The reported interval is whatever the sampling manager settles on, which can differ
            // from the floored request.
            result.RevisedSamplingInterval = m_samplingManager.ModifyMonitoring(context, itemHandle, settings);
            return result;
        }

        /// <summary>
        /// Called when a complete set of stop monitoring requests has been accumulated in a transaction.
        /// </summary>
        protected virtual void FinishStopDataMonitoringTransaction(TransactionHandle transaction)
        {
            // The transaction must be a DataTransactionHandle, because its item handles are read
            // from it.
            DataTransactionHandle dataTransaction = transaction as DataTransactionHandle;

            // stop sampling.
            StopDataMonitoring(
                transaction.Context,
                transaction,
                dataTransaction.ItemHandles);
        }

        /// <summary>
        /// Stops monitoring the value of an attribute of a node.
        /// </summary>
        /// <param name="context">The context for the request.</param>
        /// <param name="itemHandle">The handle that was assigned to the monitored item when the transaction started.</param>
        /// <returns>
        /// The result of an operation performed synchronously. Null if the operation was not completed.
        /// </returns>
        protected virtual StatusCode? StopDataMonitoring(RequestContext context, MonitoredItemHandle itemHandle)
        {
            // monitor in memory nodes.
            if (itemHandle.NodeHandle.Type == NodeAttributesType.InMemory ||
                itemHandle.NodeHandle.Type == NodeAttributesType.AddressSpaceWrapper)
            {
                return StopDataMonitoringInMemoryNode(context, itemHandle);
            }

            // monitor sampled node.
            if (itemHandle.NodeHandle.Type == NodeAttributesType.Variable ||
                itemHandle.NodeHandle.Type == NodeAttributesType.VariableWrapper)
            {
                return StopDataMonitoringSampledNode(context, itemHandle);
            }

            // For any other node type the result is null, meaning the stop was not completed here.
            return null;
        }

        /// <summary>
        /// An optional method to implement to stop a set of monitored items as a block.
        /// </summary>
        /// <param name="context">The context for the request.</param>
        /// <param name="transaction">The transaction that groups together the set of requests.</param>
        /// <param name="operationHandles">The opaque handles for the monitored items.</param>
        /// <remarks>
        /// If the server manager exposes items that need to be monitored as a block then this method can be implemented to accomplish this.
        /// The caller is only required to signal completion using the callback method provided in <paramref name="transaction"/>.
        /// </remarks>
        protected virtual void StopDataMonitoring(RequestContext context, TransactionHandle transaction, IList<MonitoredItemOperationHandle> operationHandles)
        {
            // The base block implementation stops nothing and reports BadMonitoredItemIdInvalid
            // for every item.
            DataTransactionHandle dataTransaction = (DataTransactionHandle)transaction;

            // modify sampling parameters of sampled nodes.
            for (int ii = 0; ii < dataTransaction.NodeHandles.Count; ii++)
            {
                // sampling manager could not stop any monitored items:
                ((StopMonitoringCompleteEventHandler)transaction.Callback)(operationHandles[ii], dataTransaction.CallbackData, StatusCodes.BadMonitoredItemIdInvalid, false);
            }
        }

        /// <summary>
        /// Stops monitoring an in memory node.
        /// </summary>
        private StatusCode StopDataMonitoringInMemoryNode(RequestContext context, MonitoredItemHandle itemHandle)
        {
            // Good is returned whether or not an item with this id was found.
            RemoveDataMonitoredItem(context, itemHandle);
            return StatusCodes.Good;
        }

        /// <summary>
        /// Stops monitoring a sampled variable.
        /// </summary>
        private StatusCode StopDataMonitoringSampledNode(RequestContext context, MonitoredItemHandle itemHandle)
        {
            // create the sampling manager if it does not exist.
            if (m_samplingManager == null)
            {
                m_samplingManager = new DataSamplingManager(m_server);
            }

            // Sampling is stopped first, and then the item is dropped from the sampled-item table.
            // Good is returned in every case.
            m_samplingManager.StopMonitoring(itemHandle);
            RemoveSampledDataMonitoredItem(context, itemHandle);
            return StatusCodes.Good;
        }

        /// <summary>
        /// Called when a complete set of set monitoring mode requests has been accumulated in a transaction.
        /// </summary>
        protected virtual void FinishSetDataMonitoringModeTransaction(TransactionHandle transaction)
        {
            // The transaction must be a DataTransactionHandle, because the queued modes and
            // parameters are read from it by position.
            DataTransactionHandle dataTransaction = transaction as DataTransactionHandle;

            // apply all of the changes.
            SetDataMonitoringMode(
                transaction.Context,
                transaction,
                dataTransaction.ItemHandles,
                dataTransaction.GetList<MonitoringMode>(),
                dataTransaction.GetList<MonitoringParameters>());
        }

        /// <summary>
        /// Sets the monitoring mode for the monitored item.
        /// </summary>
        /// <param name="context">The context for the request.</param>
        /// <param name="itemHandle">The handle that was assigned to the monitored item when the transaction started.</param>
        /// <param name="monitoringMode">The monitoring mode to use to monitored item.</param>
        /// <param name="parameters">The parameters to use to monitored item.</param>
        /// <returns>
        /// The result of an operation performed synchronously. Null if the operation was not completed.
        /// </returns>
        protected virtual StatusCode? SetDataMonitoringMode(RequestContext context, MonitoredItemHandle itemHandle, MonitoringMode monitoringMode, MonitoringParameters parameters)
        {
            // set monitoring mode on in memory nodes.
            if (itemHandle.NodeHandle.Type == NodeAttributesType.InMemory ||
                itemHandle.NodeHandle.Type == NodeAttributesType.AddressSpaceWrapper)
            {
                return SetDataMonitoringModeInMemoryNode(context, itemHandle, monitoringMode, parameters);
            }

            // set monitoring mode on sampled nodes.
            if (itemHandle.NodeHandle.Type == NodeAttributesType.Variable ||
                itemHandle.NodeHandle.Type == NodeAttributesType.VariableWrapper)
            {
                return SetDataMonitoringModeSampledNode(context, itemHandle, monitoringMode, parameters);
            }

            // For any other node type the result is null, meaning the mode change was not
            // completed here.
            return null;
        }

        /// <summary>
        /// An optional method to implement that sets the monitoring mode for a set of monitored items.
        /// </summary>
        /// <param name="context">The context for the request.</param>
        /// <param name="transaction">The transaction that groups together the set of requests.</param>
        /// <param name="operationHandles">The opaque handles for the monitored items.</param>
        /// <param name="monitoringModes">The monitoring modes.</param>
        /// <param name="parameters">The parameters.</param>
        /// <remarks>
        /// If the server manager exposes items that need to be monitored as a block then this method can be implemented to accomplish this.
        /// The caller is only required to signal completion using the callback method provided in <paramref name="transaction"/>.
        /// </remarks>
        protected virtual void SetDataMonitoringMode(RequestContext context, TransactionHandle transaction, IList<MonitoredItemOperationHandle> operationHandles, IList<MonitoringMode> monitoringModes, IList<MonitoringParameters> parameters)
        {
            // The base block implementation sets nothing and reports BadMonitoredItemIdInvalid for
            // each handle.
            DataTransactionHandle dataTransaction = (DataTransactionHandle)transaction;

            // modify sampling parameters of sampled nodes.
            for (int ii = 0; ii < operationHandles.Count; ii++)
            {
                // sampling manager could not set monitoring mode:
                ((SetMonitoringModeCompleteEventHandler)transaction.Callback)(operationHandles[ii], dataTransaction.CallbackData, StatusCodes.BadMonitoredItemIdInvalid, false);
            }
        }

        /// <summary>
        /// Sets the monitoring mode on an in memory node.
        /// </summary>
        private StatusCode SetDataMonitoringModeInMemoryNode(RequestContext context, MonitoredItemHandle itemHandle, MonitoringMode monitoringMode, MonitoringParameters parameters)
        {
            // A negative interval tells ModifyDataMonitoredItem to leave the sampling interval
            // alone, so only the mode changes. The parameters are not applied on this path.
            ModifyDataMonitoredItem(context, itemHandle, monitoringMode, -1);
            return StatusCodes.Good;
        }

        /// <summary>
        /// Sets the monitoring mode on a sampled variable.
        /// </summary>
        private StatusCode SetDataMonitoringModeSampledNode(RequestContext context, MonitoredItemHandle itemHandle, MonitoringMode monitoringMode, MonitoringParameters parameters)
        {
            // create the sampling manager if it does not exist.
            if (m_samplingManager == null)
            {
                m_samplingManager = new DataSamplingManager(m_server);
            }

            // Only the mode is forwarded to the sampling manager, and the parameters are not
            // passed on.
            m_samplingManager.SetMonitoringMode(itemHandle, monitoringMode);
            return StatusCodes.Good;
        }

        /// <summary>
        /// Called when an in memory node managed by the node manager is read for the first time.
        /// </summary>
        /// <param name="context">The context.</param>
        /// <param name="nodeHandle">The node handle.</param>
        /// <param name="node">The node.</param>
        protected virtual void InMemoryNodeReadStarted(RequestContext context, NodeAttributeHandle nodeHandle, Node node)
        {
            // NOTE: Optional method for subclasses to override.
        }

        /// <summary>
        /// Called when an in memory node managed by the node manager is written.
        /// </summary>
        /// <param name="context">The context.</param>
        /// <param name="nodeHandle">The node handle.</param>
        /// <param name="node">The node.</param>
        protected virtual void InMemoryNodeWriteCompleted(RequestContext context, NodeAttributeHandle nodeHandle, Node node)
        {
            // NOTE: Optional method for subclasses to override.
        }

        /// <summary>
        /// Called when monitoring starts on an in memory node managed by the node manager.
        /// </summary>
        /// <param name="context">The context.</param>
        /// <param name="nodeHandle">The node handle.</param>
        /// <param name="samplingInterval">The minimum sampling interval for all active monitored items.</param>
        protected virtual void InMemoryNodeMonitoringStarted(RequestContext context, NodeAttributeHandle nodeHandle, double samplingInterval)
        {
            // NOTE: Optional method for subclasses to override.
        }

        /// <summary>
        /// Called when monitoring is modified on an in memory node managed by the node manager.
        /// </summary>
        /// <param name="context">The context.</param>
        /// <param name="nodeHandle">The node handle.</param>
        /// <param name="samplingInterval">The minimum sampling interval for all active monitored items.</param>
        protected virtual void InMemoryNodeMonitoringModified(RequestContext context, NodeAttributeHandle nodeHandle, double samplingInterval)
        {
            // NOTE: Optional method for subclasses to override.
        }

        /// <summary>
        /// Called when all monitored items are stopped to an in memory node managed by the node manager.
        /// </summary>
        protected virtual void InMemoryNodeMonitoringStopped(RequestContext context, NodeAttributeHandle nodeHandle)
        {
            // NOTE: Optional method for subclasses to override.
        }

        #endregion

        #region Internal Methods

        /// <summary>
        /// Creates a data monitored item
        /// </summary>
        private DataMonitoredItem CreateDataMonitoredItem(RequestContext context, MonitoredItemHandle itemHandle, MonitoredItemCreateRequest request, DataChangeEventHandler callback)
        {
            // In-memory items are grouped per node and attribute. The subclass is told the
            // smallest interval across the whole group. For example, items at 1000 ms and 250 ms
            // give 250 ms.
            DataMonitoredItem monitoredItem = new DataMonitoredItem(itemHandle, request, callback);
            NodeAttributeId id = new NodeAttributeId(itemHandle.NodeId, itemHandle.AttributeId);
            bool active = false;
            // The interval starts at double.MaxValue so that the first item always sets the
            // minimum.
            double samplingInterval = double.MaxValue;

            // m_lock guards both item tables. The subclass hook runs only after the lock has been
            // released.
            lock (m_lock)
            {
                List<DataMonitoredItem> items = null;

                // lookup items monitored by item handle.
                if (!m_dataMonitoredItems.TryGetValue(id, out items))
                {
                    // The first item on a node and attribute pair creates that pair's list.
                    m_dataMonitoredItems[id] = items = new List<DataMonitoredItem>();
                }

                // save reference to item to monitor.
                items.Add(monitoredItem);

                // calculate sampling interval.
                for (int ii = 0; ii < items.Count; ii++)
                {
                    // Disabled items count toward the minimum interval too. Only the active flag
                    // looks at the mode.
                    samplingInterval = Math.Min(samplingInterval, items[ii].SamplingInterval);

                    if (items[ii].MonitoringMode != MonitoringMode.Disabled)
                    {
                        active = true;
                    }
                }
            }

            // notify subclasses that monitoring has started.
            if (active)
            {
                // The hook fires on every create while any item on the node is enabled, not only
                // for the first item.
                InMemoryNodeMonitoringStarted(context, itemHandle.NodeHandle, samplingInterval);
            }

            return monitoredItem;
        }

        /// <summary>
        /// Creates a sampled data monitored item.
        /// </summary>
        private DataMonitoredItem CreateSampledDataMonitoredItem(RequestContext context, MonitoredItemHandle itemHandle, MonitoredItemCreateRequest request, DataChangeEventHandler callback)
        {
            // Sampled items are kept in a separate table. No subclass hook runs here, because the
            // sampling manager owns their intervals.
            DataMonitoredItem monitoredItem = new DataMonitoredItem(itemHandle, request, callback);
            NodeAttributeId id = new NodeAttributeId(itemHandle.NodeId, itemHandle.AttributeId);

            lock (m_lock)
            {
                List<DataMonitoredItem> items = null;

                // lookup items monitored by item handle.
                if (!m_sampledDataMonitoredItems.TryGetValue(id, out items))
                {
                    m_sampledDataMonitoredItems[id] = items = new List<DataMonitoredItem>();
                }

                // save reference to item to monitor.
                items.Add(monitoredItem);
            }

            return monitoredItem;
        }

        /// <summary>
        /// Updates the monitored item based on the new request.
        /// </summary>
        private DataMonitoredItem ModifyDataMonitoredItem(RequestContext context, MonitoredItemHandle itemHandle, MonitoringMode? monitoringMode, double requestedSamplingInterval)
        {
            DataMonitoredItem item = null;
            NodeAttributeId id = new NodeAttributeId(itemHandle.NodeId, itemHandle.NodeHandle.AttributeId);
            bool active = false;
            double samplingInterval = double.MaxValue;

            // The floor stays at zero unless the attribute is Value and the node is a
            // VariableNode, so the requested interval is otherwise stored as it is.
            double minimumSamplingInterval = 0;

            NodeAttributeHandle nodeHandle = itemHandle.NodeHandle;
            if (Attributes.Value == nodeHandle.AttributeId)
            {
                VariableNode node = nodeHandle.UserData as VariableNode;
                if (null != node)
                {
                    minimumSamplingInterval = node.MinimumSamplingInterval;
                }
            }

            lock (m_lock)
            {
                List<DataMonitoredItem> items = null;

                // find monitored item by handle.
                if (m_dataMonitoredItems.TryGetValue(id, out items))
                {
                    // The loop does two jobs: it finds the matching item and recomputes the group
                    // minimum. The matching item is updated before its interval enters that
                    // minimum.
                    for (int ii = 0; ii < items.Count; ii++)
                    {
                        if (items[ii].ItemHandle.MonitoredItemId == itemHandle.MonitoredItemId)
                        {
                            item = items[ii];

                            if (monitoringMode != null) item.MonitoringMode = monitoringMode.Value;

                            // A negative interval means the interval is left unchanged. The
                            // set-mode path relies on this.
                            if (requestedSamplingInterval >= 0)
                            {
                                // For example, a request for 100 ms with a 500 ms minimum stores
                                // 500 ms.
                                item.SamplingInterval = Math.Max(requestedSamplingInterval, minimumSamplingInterval);
                            }
                        }

                        // calculate sampling interval.
                        samplingInterval = Math.Min(samplingInterval, items[ii].SamplingInterval);

                        if (items[ii].MonitoringMode != MonitoringMode.Disabled)
                        {
                            active = true;
                        }
                    }
                }
            }

            // notify subclasses that monitoring has been modified.
            if (active)
            {
                // While any item stays enabled, current values are pushed before the subclass
                // hears the new minimum. If none is enabled, neither call is made.
                ReportDataChanges(context, itemHandle.NodeHandle);
                InMemoryNodeMonitoringModified(context, itemHandle.NodeHandle, samplingInterval);
            }

            // The result is null when no item with this id exists for the node and attribute.
            return item;
        }

        /// <summary>
        /// Updates the monitored item based on the new request.
        /// </summary>
        private DataMonitoredItem RemoveDataMonitoredItem(RequestContext context, MonitoredItemHandle itemHandle)
        {
            DataMonitoredItem item = null;
            NodeAttributeId id = new NodeAttributeId(itemHandle.NodeId, itemHandle.NodeHandle.AttributeId);
            bool active = false;
            double samplingInterval = double.MaxValue;

            lock (m_lock)
            {
                List<DataMonitoredItem> items = null;

                // find monitored item by handle.
                if (m_dataMonitoredItems.TryGetValue(id, out items))
                {
                    // Only the non-matching items feed the new minimum and the active flag, so
                    // both describe the items that remain.
                    for (int ii = 0; ii < items.Count; ii++)
                    {
                        if (itemHandle.MonitoredItemId == items[ii].ItemHandle.MonitoredItemId)
                        {
                            item = items[ii];
                            items.RemoveAt(ii);
                            // Stepping back keeps the element that shifted into the freed slot
                            // from being skipped.
                            ii--;

                            // remove node handle if no more items being monitored.
                            if (items.Count == 0)
                            {
                                // An emptied list is dropped, so the table only holds pairs that
                                // still have items. Count is then zero, and the loop ends.
                                m_dataMonitoredItems.Remove(id);
                            }
                        }
                        else
                        {
                            // calculate sampling interval.
                            samplingInterval = Math.Min(samplingInterval, items[ii].SamplingInterval);

                            if (items[ii].MonitoringMode != MonitoringMode.Disabled)
                            {
                                active = true;
                            }
                        }
                    }
                }
            }

            // notify subclasses that monitoring has stopped.
            if (active)
            {
                // For example, removing the 250 ms item from a group of enabled 250 ms and 1000 ms
                // items reports 1000 ms. If nothing enabled remains, or the id was not found, the
                // Stopped hook runs.
                InMemoryNodeMonitoringModified(context, itemHandle.NodeHandle, samplingInterval);
            }
            else
            {
                InMemoryNodeMonitoringStopped(context, itemHandle.NodeHandle);
            }

            // The result is null when no item with this id was found.
            return item;
        }

        /// <summary>
        /// Updates the sampled monitored item.
        /// </summary>
        private DataMonitoredItem RemoveSampledDataMonitoredItem(RequestContext context, MonitoredItemHandle itemHandle)
        {
            DataMonitoredItem item = null;
            NodeAttributeId id = new NodeAttributeId(itemHandle.NodeId, itemHandle.NodeHandle.AttributeId);

            lock (m_lock)
            {
                List<DataMonitoredItem> items = null;

                // find monitored item by handle.
                if (m_sampledDataMonitoredItems.TryGetValue(id, out items))
                {
                    for (int ii = 0; ii < items.Count; ii++)
                    {
                        if (itemHandle.MonitoredItemId == items[ii].ItemHandle.MonitoredItemId)
                        {
                            item = items[ii];
                            items.RemoveAt(ii);

                            // remove node handle if no more items being monitored.
                            if (items.Count == 0)
                            {
                                // An emptied list is dropped, so the sampled table only holds
                                // pairs that still have items.
                                m_sampledDataMonitoredItems.Remove(id);
                            }
                        }
                    }
                }
            }

            // The result is null when no sampled item with this id was found.
            return item;
        }

        #endregion

        #endregion
    }

    // Methods of BaseNodeManager that are related to method calls.
    public partial class BaseNodeManager
    {
        #region Method Calls

        /// <summary>
        /// Begins a transaction for invoking methods on a node.
        /// </summary>
        /// <param name="context">The context for the request.</param>
        /// <param name="totalItemCountHint">The total item count hint.</param>
        /// <param name="callback">The callback that must be invoked when the item is done updating.</param>
        /// <param name="callbackData">The callback data.</param>
        /// <param name="handle">The opaque handle to identify the call.</param>
        /// <returns>A status code indicating whether the transaction could be started.</returns>
        public virtual StatusCode BeginCallTransaction(
           RequestContext context,
           uint totalItemCountHint,
           CallCompleteEventHandler callback,
           object callbackData,
           out TransactionHandle handle)
        {
            // Entry and exit traces wrap a try/finally, so the exit trace is written even when the
            // body throws.
            if (TraceBase<TraceServerInternalModuleInfo>.IncludeProgramFlow)
            {
                TraceBase<TraceServerInternalModuleInfo>.ProgramFlow("=> BaseNodeManager.BeginCallTransaction()");
            }

            try
            {
                // The transaction holds the context, the completion callback and the callback
                // data. BeginCall queues calls to it, and FinishCallTransaction dispatches them.
                handle = new CallTransactionHandle(context, callback, callbackData);
                return StatusCodes.Good;
            }
            finally
            {
                if (TraceBase<TraceServerInternalModuleInfo>.IncludeProgramFlow)
                {
                    TraceBase<TraceServerInternalModuleInfo>.ProgramFlow("<= BaseNodeManager.BeginCallTransaction()");
                }
            }
        }

        /// <summary>
        /// Checks for intermediate errors in the call request.
        /// </summary>
        /// <param name="methodHandle">The method handle.</param>
        /// <param name="inputArguments">The input arguments.</param>
        public virtual StatusCode BeginCall(MethodOperationHandle methodHandle, IList<Variant> inputArguments)
        {
            if (TraceBase<TraceServerInternalModuleInfo>.IncludeProgramFlow)
            {
                TraceBase<TraceServerInternalModuleInfo>.ProgramFlow("=> BaseNodeManager.BeginCall()");
            }

            try
            {
                // Bad input throws an exception here instead of returning a bad status code.
                if (methodHandle == null)
                {
                    throw new ArgumentNullException(nameof(methodHandle));
                }

                // A handle must belong to this manager. Another manager's transaction cannot be
                // used here.
                if (!ReferenceEquals(methodHandle.MethodManager, this))
                {
                    throw new ArgumentException("MethodOperationHandle passed to wrong IMethodManager", nameof(methodHandle));
                }

                CallTransactionHandle transaction = methodHandle.Transaction as CallTransactionHandle;

                // A transaction marked Done takes no further calls.
                if ((transaction == null) || (transaction.Done))
                {
                    throw new ArgumentException("Transaction for MethodOperationHandle is not valid.", nameof(methodHandle));
                }

                // Method handles and input arguments are appended in lockstep, and
                // FinishCallTransaction pairs them by index.
                transaction.MethodHandles.Add(methodHandle);
                transaction.InputArguments.Add(inputArguments);
                return StatusCodes.Good;
            }
            finally
            {
                if (TraceBase<TraceServerInternalModuleInfo>.IncludeProgramFlow)
                {
                    TraceBase<TraceServerInternalModuleInfo>.ProgramFlow("<= BaseNodeManager.BeginCall()");
                }
            }
        }

        /// <summary>
        /// Completes all pending calls in the transaction.
        /// </summary>
        /// <param name="transaction">The transaction.</param>
        public virtual void FinishCallTransaction(TransactionHandle transaction)
        {
            // The transaction must be a CallTransactionHandle, because its queued method handles
            // and input arguments are read from it.
            CallTransactionHandle callTransaction = transaction as CallTransactionHandle;

            // Each call is dispatched separately and completes through the transaction callback on
            // its own. Completions can therefore arrive in any order.
            for (int ii = 0; ii < callTransaction.MethodHandles.Count; ii++)
            {
                CallMethodArguments args = new CallMethodArguments
                {
                    Transaction = callTransaction,
                    Method = callTransaction.MethodHandles[ii],
                    InputArguments = callTransaction.InputArguments[ii]
                };

                // A method with an async dispatcher takes the awaited path. All other methods run
                // synchronously on the chosen thread.
                if (args.Method.AsyncDispatcher != null)
                {
                    SynchronizationContext context = args.Method.SynchronizationContext;

                    // make sure data changes are sent back on the context thread.
                    if (context != null)
                    {
                        // Only calls posted to a synchronization context set DoNotBlockThread, and
                        // that flag is handed to the completion callback.
                        args.DoNotBlockThread = true;
                        // Post queues the work and returns, so this method can finish before any
                        // call has run.
                        context.Post(CallAsyncMethodOnSynchronizationContext, args);
                    }
                    else
                    {
                        // Without a synchronization context the call goes to the server's thread
                        // pool, whose callback also receives a status code.
                        Server.RunInThreadPool(CallAsyncMethodInThreadPool, args);
                    }
                }
                else
                {
                    SynchronizationContext context = args.Method.SynchronizationContext;

                    // make sure response sent back on the context thread.
                    if (context != null)
                    {
                        args.DoNotBlockThread = true;
                        context.Post(CallMethodOnSynchronizationContext, args);
                    }
                    else
                    {
                        Server.RunInThreadPool(CallMethodInThreadPool, args);
                    }
                }
            }
        }

        private void CallMethodInThreadPool(object data, StatusCode error)
        {
            CallMethodArguments args = (CallMethodArguments)data;

            // If the thread pool reports an error, the method is never invoked, and that error
            // becomes the call's result.
            if (error.IsBad())
            {
                CallTransactionHandle transaction = args.Transaction;
                MethodOperationHandle mh = args.Method;

                ((CallCompleteEventHandler)transaction.Callback)(
                    mh,
                    transaction.CallbackData,
                    new CallMethodResult() { StatusCode = error },
                    false);

                return;
            }

            CallMethod(args);
        }

        private void CallMethodOnSynchronizationContext(object data)
        {
            CallMethod((CallMethodArguments)data);
        }

        private void CallMethod(CallMethodArguments args)
        {
            CallTransactionHandle transaction = args.Transaction;
            MethodOperationHandle mh = args.Method;
            IList<Variant> inputArguments = args.InputArguments;
            bool doNotBlockThread = args.DoNotBlockThread;

            // A deadline of zero means no deadline. The check runs when the call executes, so a
            // call queued past its deadline returns BadTimeout without being invoked.
            if (transaction.Context.OperationDeadline != 0 && transaction.Context.OperationDeadline < Utils.GetTickCount())
            {
                ((CallCompleteEventHandler)transaction.Callback).Invoke(
                    mh,
                    transaction.CallbackData,
                    new CallMethodResult { StatusCode = StatusCodes.BadTimeout },
                    false);
                return;
            }

            // invoke method.
            try
            {
                // Any exception from the access checks, the validation or the dispatcher is turned
                // into BadUnexpectedError carrying its message.
                CallMethodResult result = CallMethod(transaction.Context, mh.MethodHandle, inputArguments);

                ((CallCompleteEventHandler)transaction.Callback)(
                    mh,
                    transaction.CallbackData,
                    result,
                    doNotBlockThread);
            }
            catch (Exception e)
            {
                CallMethodResult result = new CallMethodResult()
                {
                    StatusCode = new StatusCode(e, StatusCodes.BadUnexpectedError, e.Message)
                };

                ((CallCompleteEventHandler)transaction.Callback)(
                    mh,
                    transaction.CallbackData,
                    result,
                    doNotBlockThread);
            }
        }

        private void CallAsyncMethodInThreadPool(object data, StatusCode error)
        {
            CallAsyncMethod((CallMethodArguments)data);
        }

        private void CallAsyncMethodOnSynchronizationContext(object data)
        {
            CallAsyncMethod((CallMethodArguments)data);
        }

        /// <summary>
        /// The method is async void, so every outcome must be reported through the callback.
        /// Exceptions from the awaited call are caught below for that reason.
        /// </summary>
        private async void CallAsyncMethod(CallMethodArguments args)
        {
            CallTransactionHandle transaction = args.Transaction;
            MethodOperationHandle mh = args.Method;
            IList<Variant> inputArguments = args.InputArguments;
            bool doNotBlockThread = args.DoNotBlockThread;

            // invoke method.
            try
            {
                // ConfigureAwait(false) lets the completion callback run on a thread pool thread
                // instead of the synchronization context.
                CallMethodResult result = await CallMethodAsync(transaction.Context, mh.MethodHandle, inputArguments).ConfigureAwait(false);

                ((CallCompleteEventHandler)transaction.Callback)(
                    mh,
                    transaction.CallbackData,
                    result,
                    doNotBlockThread);
            }
            catch (Exception e)
            {
                CallMethodResult result = new CallMethodResult
                {
                    StatusCode = new StatusCode(e, StatusCodes.BadUnexpectedError, e.Message)
                };

                ((CallCompleteEventHandler)transaction.Callback)(
                    mh,
                    transaction.CallbackData,
                    result,
                    doNotBlockThread);
            }
        }

        /// <summary>
        /// A protected method used by subclasses that can be used to implement delegated method calls.
        /// </summary>
        /// <remarks>
        /// If this method is overridden then the ValidateMethodCall() and CallMethodAsync() methods have defaults
        /// implementations which will call the delegates.
        /// </remarks>
        /// <returns>A delegate that will be used to execute the method; <c>null</c> if no delegate exists.</returns>
        protected virtual CallMethodEventHandler GetMethodDispatcher(RequestContext context, MethodHandle methodHandle)
        {
            // The base implementation supplies no delegate.
            return null;
        }

        /// <summary>
        /// Access is checked in order: the access manager, then the owning node, then the method
        /// node. The first failure returns its status, and the method is not invoked. A null access
        /// manager, or user data that is not a Node, skips that check.
        /// </summary>
        protected CallMethodResult CallMethod(RequestContext context, MethodHandle methodHandle, IList<Variant> inputArguments)
        {
            // check user has permission to call method.
            if (methodHandle.UserAccessManager != null)
            {
                if (!methodHandle.UserAccessManager.HasAccess(context, methodHandle))
                {
                    return new CallMethodResult() { StatusCode = StatusCodes.BadUserAccessDenied };
                }
            }

            // check user has permission to see object that owns the method.
            Node ownerNode = methodHandle.BrowseHandle.UserData as Node;

            if (ownerNode != null)
            {
                if (CannotPassNodeAccessChecks(context, ownerNode, false, out StatusCode accessResult))
                {
                    return new CallMethodResult() { StatusCode = accessResult };
                }
            }

            // check user has permission to see method.
            Node methodObject = methodHandle.UserData as Node;

            if (methodObject != null)
            {
                if (CannotPassNodeAccessChecks(context, methodObject, false, out StatusCode accessResult))
                {
                    return new CallMethodResult() { StatusCode = accessResult };
                }
            }

            // call method.
            StatusCode statusCode = CallMethod(context, methodHandle, inputArguments, out List<StatusCode> inputArgumentResults, out List<Variant> outputArguments);
            // The status, the per-argument results and the outputs are combined into a single
            // result.
            return CreateCallMethodResult(statusCode, inputArgumentResults, outputArguments);
        }

        /// <summary>
        /// Invokes a method associated with node and returns the result.
        /// </summary>
        /// <param name="context">The object that identifies the user and current operation. It contains additional information such as locale and diagnostics masks.</param>
        /// <param name="methodHandle">The method handle.</param>
        /// <param name="inputArguments">An array that contains the input arguments for the method call.</param>
        /// <param name="inputArgumentResults">An array has one result for each element in the input arguments. Good if the value was successfully set; Bad if an error occurred.</param>
        /// <param name="outputArguments">The output arguments.</param>
        /// <returns>
        /// The status the method call; <c>GoodResultsMayBeIncomplete</c> if failed to call method or if the results returned miss information.
        /// </returns>
        /// <exception cref="StatusException">The exception thrown by a method. StatusCode specifies the error.</exception>
        protected virtual StatusCode CallMethod(RequestContext context, MethodHandle methodHandle, IList<Variant> inputArguments, out List<StatusCode> inputArgumentResults, out List<Variant> outputArguments)
        {
            // When validation fails, the output arguments stay null.
            outputArguments = null;

            // validate method call.
            StatusCode? statusCode = ValidateMethodCall(context, methodHandle, inputArguments, out inputArgumentResults);

            // A non-null status from validation ends the call. A null status lets the call go
            // ahead.
            if (statusCode != null)
            {
                return statusCode.Value;
            }

            // call synchronously.
            return CallMethodSync(context, methodHandle, inputArguments, inputArgumentResults, out outputArguments);
        }

        /// <summary>
        /// Will call the method using the dispatcher if one was provided.
        /// </summary>
        private StatusCode CallMethodSync(RequestContext context, MethodHandle methodHandle, IList<Variant> inputArguments, List<StatusCode> inputArgumentResults, out List<Variant> outputArguments)
        {
            // create a list of empty arguments.
            outputArguments = GetMethodOutputArguments(methodHandle.MethodId);

            // call the delegate.
            if (methodHandle.Dispatcher == null)
            {
                // Without a dispatcher the call returns BadNotImplemented. The default output list
                // has already been built by then.
                return StatusCodes.BadNotImplemented;
            }

            try
            {
                // The dispatcher receives the output list already filled with defaults, one entry
                // for each declared output, and can overwrite entries by index.
                return methodHandle.Dispatcher(context, methodHandle, inputArguments, inputArgumentResults, outputArguments);
            }
            catch (StatusException e)
            {
                StatusCode code = e.StatusCode;

                // A bad code thrown in a StatusException is returned without its additional info.
                // A code that is not bad is wrapped as the inner code of a BadUnexpectedError.
                if (code.IsBad())
                {
                    return code.WithoutAdditionalInfo();
                }

                return new StatusCode(StatusCodes.BadUnexpectedError, null, null, e.Message, e.StackTrace, code);
            }
            catch (MethodCallArgumentException e)
            {
                // Argument errors are written into the per-argument results, and the call then
                // returns BadInvalidArgument. Other exceptions propagate to the caller.
                SetInputArgumentResults(methodHandle.MethodId, inputArgumentResults, e);
                return new StatusCode(StatusCodes.BadInvalidArgument, e.Error.Message);
            }
        }

        /// <summary>
        /// Gets the method output arguments.
        /// </summary>
        /// <param name="methodId">The method ID.</param>
        private List<Variant> GetMethodOutputArguments(NodeId methodId)
        {
            // When the method declares no OutputArguments, the list stays empty.
            List<Variant> outputArguments = new List<Variant>();

            // set up output arguments
            Argument[] output = Server.InternalClient.ReadValue<Argument[]>(Server.DefaultRequestContext, methodId, NormeTra.UaBase.BrowseNames.OutputArguments);

            if (output != null)
            {
                // There is one entry per declared argument, in declared order. For example, two
                // declared outputs give a list of two entries, each holding its type's default.
                outputArguments = new List<Variant>(output.Length);

                for (int i = 0; i < output.Length; i++)
                {
                    object defaultValue = TypeUtils.GetDefaultValue(output[i].DataType, output[i].ValueRank, Server.TypeManager);

                    Variant defaultArg = new Variant(defaultValue);
                    outputArguments.Add(defaultArg);
                }
            }

            return outputArguments;
        }

        #endregion
    }
}
