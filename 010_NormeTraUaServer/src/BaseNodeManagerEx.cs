using System;
using NormeTra.UaBase;

namespace NormeTra.UaServer
{
    /// <summary>
    /// Provides the access to cached values from an external data source.
    /// </summary>
    public class BaseNodeManagerEx : BaseNodeManager
    {
        #region NodeAttributeHandleEx Class
        /// <summary>
        /// Provides the additional information stored with a NodeAttributeHandle.
        /// </summary>
        private class NodeAttributeHandleEx : NodeAttributeHandle
        {
            #region Public Properties
            /// <summary>
            /// The data source associated with the node.
            /// </summary>
            public ExternalDataSource DataSource { get; set; }
            #endregion

            #region Internal Methods
            /// <summary>
            /// Constructs a node attribute handle from an existing handle.
            /// </summary>
            /// <param name="handle">A node attribute associated with a server node manager.</param>
            public NodeAttributeHandleEx(NodeAttributeHandle handle)
            :
                base(handle.IOManager,
                    handle.NodeManager,
                    handle.UserAccessManager,
                    handle.NodeId,
                    handle.AttributeId)
            {
                // The base constructor does not receive these fields, so they are copied here to
                // keep the wrapper equivalent to the original handle.
                NodeData = handle.NodeData;
                Type = handle.Type;
                UserData = handle.UserData;
            }
            #endregion
        }
        #endregion

        #region Public Methods
        /// <summary>
        /// Constructs a node manager with the specified namespace uris (DO NOT USE).
        /// </summary>
        public BaseNodeManagerEx(ServerManager server, params string[] namespaceUris)
        :
            base(server, namespaceUris)
        {
            // There is one data source for each node and attribute pair, shared by every handle
            // and subscription for that pair.
            m_datasources = new System.Collections.Generic.Dictionary<NodeAttributeId, ExternalDataSource>();
        }

        /// <summary>
        /// Called when the sampling interval for a data source changes.
        /// </summary>
        /// <param name="context">The request context.</param>
        /// <param name="nodeHandle">The node handle for the attribute that is changing.</param>
        /// <param name="oldSamplingInterval">The old sampling interval.</param>
        /// <param name="newSamplingInterval">The new sampling interval.</param> 
        protected virtual void OnMonitoringChanged(RequestContext context, NodeAttributeHandle nodeHandle, double oldSamplingInterval, double newSamplingInterval)
        {
            // to be overridden in derived class
        }

        /// <summary>
        /// Called to report a change in the value of an attribute from an external data source.
        /// </summary>
        /// <param name="context">The request context.</param>
        /// <param name="nodeHandle">The node handle for the attribute that is changing.</param>
        /// <param name="dv">The new value.</param>
        protected virtual void ReportChange(RequestContext context, NodeAttributeHandle nodeHandle, DataValue dv)
        {
            // Handles that were not wrapped by GetNodeHandle have no data source, so the change is
            // dropped.
            var nodeHandleEx = nodeHandle as NodeAttributeHandleEx;

            if (nodeHandleEx == null || nodeHandleEx.DataSource == null)
            {
                return;
            }

            // The lock makes updating the cache and notifying subscribers one step, so a
            // concurrent StartMonitoring cannot miss a value or see it twice.
            lock (nodeHandleEx.DataSource)
            {
                nodeHandleEx.DataSource.CachedValue = dv;
                ReportChange(context, nodeHandleEx, nodeHandleEx.DataSource.MonitoredItems, dv);
            }
        }

        /// <summary>
        /// Called to report a failure to read from an external data source.
        /// </summary>
        /// <param name="context">The request context.</param>
        /// <param name="nodeHandle">The node handle for the attribute that is changing.</param>
        /// <param name="status">The new status code.</param>
        protected virtual void ReportStatusChange(RequestContext context, NodeAttributeHandle nodeHandle, StatusCode status)
        {
            // Handles without a data source are ignored.
            var nodeHandleEx = nodeHandle as NodeAttributeHandleEx;

            if (nodeHandleEx == null || nodeHandleEx.DataSource == null)
            {
                return;
            }

            lock (nodeHandleEx.DataSource)
            {
                var dv = new DataValue();
                dv.StatusCode = status;
                dv.ServerTimestamp = DateTime.UtcNow;

                // A status that is not Bad keeps the last value and source timestamp, so readers
                // still get data; a Bad status leaves the value empty.
                if (nodeHandleEx.DataSource.CachedValue != null && !status.IsBad())
                {
                    dv.WrappedValue = nodeHandleEx.DataSource.CachedValue.WrappedValue;
                    dv.SourceTimestamp = nodeHandleEx.DataSource.CachedValue.SourceTimestamp;
                }

                // The status-only value replaces the cache, so later reads also see the new
                // status.
                nodeHandleEx.DataSource.CachedValue = dv;
                ReportChange(context, nodeHandleEx, nodeHandleEx.DataSource.MonitoredItems, dv);
            }
        }
        #endregion

        #region Private Methods
        private void ReportChange(
            RequestContext context,
            NodeAttributeHandleEx nodeHandle,
            ExternalDataSourceMonitoredItem[] monitoredItems,
            DataValue dv)
        {
            // Null means no subscribers.
            if (monitoredItems == null)
            {
                return;
            }

            for (int ii = 0; ii < monitoredItems.Length; ii++)
            {
                ExternalDataSourceMonitoredItem item = monitoredItems[ii];

                // check if monitoring is disabled.
                if (item.MonitoringMode == MonitoringMode.Disabled)
                {
                    continue;
                }

                // Each item gets its own copy shaped by its index range and encoding, while the
                // shared dv is left untouched.
                DataValue dv1 = dv;

                // apply the index range if required.
                if (!String.IsNullOrEmpty(item.IndexRange) || !QualifiedName.IsNull(item.DataEncoding))
                {
                    dv1 = ApplyIndexRangeAndEncoding(nodeHandle, dv1, item.IndexRange, item.DataEncoding);
                }

                // The last argument is always true for changes pushed from the data source.
                item.Callback(context, item.ItemHandle, dv1, true);
            }
        }
        #endregion

        /// <summary>
        /// Retrieves a handle for the specified node.
        /// </summary>
        /// <param name="context">The context.</param>
        /// <param name="nodeId">The node id for node with requested attribute.</param>
        /// <param name="attributeId">The attribute id for the requst attribute.</param>
        /// <param name="handle">The opaque handle.</param>
        /// <returns>A status code that indicates the specified node is not valid.</returns>     
        public override StatusCode GetNodeHandle(RequestContext context, NodeId nodeId, uint attributeId, out NodeAttributeHandle handle)
        {
            // Only handles for UaNode are wrapped; other handle types and failures are passed
            // through unchanged.
            StatusCode result = base.GetNodeHandle(context, nodeId, attributeId, out handle);

            // check for existing handle.
            if (result.IsBad() || handle != null && handle.Type != (uint)NodeManagerHandleTypes.UaNode)
            {
                return result;
            }

            ExternalDataSource datasource = null;

            // The dictionary is shared across requests, so finding or creating the entry is done
            // under its lock. This keeps to one data source per key.
            lock (m_datasources)
            {   
                var key = new NodeAttributeId(nodeId, attributeId);

                if (!m_datasources.TryGetValue(key, out datasource))
                {
                    // The entry is created on first access and stays in the dictionary from then
                    // on.
                    m_datasources[key] = datasource = new ExternalDataSource();
                }
            }

            // The data source is created even when the base call returns no handle, but it is
            // attached only when a handle exists.
            if (handle != null)
            {
                var handleEx = new NodeAttributeHandleEx(handle);
                handleEx.DataSource = datasource;
                handle = handleEx;
            }
            else
            {
                TraceBase<TraceServerModuleInfo>.Warning("NodeAttributeHandle is null");
            }
            return result;
        }

        /// <summary>
        /// Reads the value for the attribute.
        /// </summary>
        /// <param name="context">The context to use for reading.</param>
        /// <param name="nodeHandle">The node handle for the attribute that is being read.</param>
        /// <param name="indexRange">The index range if the value is an array.</param>
        /// <param name="dataEncoding">The name that identifies the required encoding for the value.</param>
        protected override DataValue Read(RequestContext context, NodeAttributeHandle nodeHandle, string indexRange, QualifiedName dataEncoding)
        {
            // Handles that are not wrapped fall back to the normal stored-attribute read.
            var nodeHandleEx = nodeHandle as NodeAttributeHandleEx;

            // check if this is a monitored attribute.
            if (nodeHandleEx == null || nodeHandleEx.DataSource == null)
            {
                return base.Read(context, nodeHandle, indexRange, dataEncoding);
            }

            // Reads are served from the cache; the external source is never queried here.
            DataValue value = nodeHandleEx.DataSource.CachedValue;

            // Before the first report arrives, readers get BadWaitingForInitialData instead of
            // null.
            if (value == null)
            {
                value = new DataValue();
                value.ServerTimestamp = DateTime.UtcNow;
                value.StatusCode = StatusCodes.BadWaitingForInitialData;
            }

            // apply the index range if required.
            if (!String.IsNullOrEmpty(indexRange) || !QualifiedName.IsNull(dataEncoding))
            {
                // The cached value itself is not changed; ApplyIndexRangeAndEncoding returns the
                // value handed back to the caller.
                value = ApplyIndexRangeAndEncoding(nodeHandle, value, indexRange, dataEncoding);
            }

            // all done.
            return value;
        }

        /// <summary>
        /// Tells the node manager to start monitoring data associated with a node.
        /// </summary>
        /// <param name="context">The context.</param>
        /// <param name="itemHandle">A opaque handle supplied by the node manager to refer to the item being monitored.</param>
        /// <param name="settings">The settings being used to create the item.</param>
        /// <param name="callback">The function to invoke when the value changes.</param>
        /// <returns>The initial result for monitoring a data item.</returns>
        protected override DataMonitoringResult StartDataMonitoring(
            RequestContext context,
            MonitoredItemHandle itemHandle,
            MonitoredItemCreateRequest settings,
            DataChangeEventHandler callback)
        {
            // Only wrapped handles are handled here; all others go to the base implementation.
            var nodeHandleEx = itemHandle.NodeHandle as NodeAttributeHandleEx;

            // check if this is a monitored attribute.
            if (nodeHandleEx == null)
            {
                return base.StartDataMonitoring(context, itemHandle, settings, callback);
            }

            // check read access for supplied context.
            if (!HasAccess(context, nodeHandleEx, UserAccessMask.Read))
            {
                return new DataMonitoringResult() { StatusCode = StatusCodes.BadUserAccessDenied };
            }

            // validate the monitoring request.
            var result = Server.ValidateDataMonitoringRequest(
                context,
                itemHandle.NodeHandle,
                settings.ItemToMonitor,
                settings.RequestedParameters,
                null);

            if (result.StatusCode.IsBad())
            {
                return result;
            }

            ExternalDataSource datasource = nodeHandleEx.DataSource;
            double oldSamplingInterval = 0;
            double newSamplingInterval = 0;

            // The minimum is taken before and after under one lock, so the difference reflects
            // exactly this item's addition.
            lock (datasource)
            {
                oldSamplingInterval = datasource.GetMinSamplingInterval();

                newSamplingInterval = datasource.StartMonitoring(
                    itemHandle,
                    settings.ItemToMonitor.IndexRange,
                    settings.ItemToMonitor.DataEncoding,
                    settings.RequestedParameters.SamplingInterval,
                    settings.MonitoringMode,
                    callback);
            }

            // try an immediate update if enabled.
            if (settings.MonitoringMode != MonitoringMode.Disabled)
            {
                var value = datasource.CachedValue;

                if (value == null)
                {
                    value = new DataValue();
                    value.ServerTimestamp = DateTime.UtcNow;
                    value.StatusCode = StatusCodes.BadWaitingForInitialData;
                }

                // apply the index range if required.
                if (!String.IsNullOrEmpty(settings.ItemToMonitor.IndexRange)
                    || !QualifiedName.IsNull(settings.ItemToMonitor.DataEncoding))
                {
                    value = ApplyIndexRangeAndEncoding(
                        nodeHandleEx,
                        value,
                        settings.ItemToMonitor.IndexRange,
                        settings.ItemToMonitor.DataEncoding);
                }

                callback(context, itemHandle, value, true);
            }

            // check if the sampling rate changed.
            if (oldSamplingInterval != newSamplingInterval)
            {
                OnMonitoringChanged(context, nodeHandleEx, oldSamplingInterval, newSamplingInterval);
            }

            return result;
        }

        /// <summary>
        /// Tells the server to modify the monitoring settings for an item.
        /// </summary>
        /// <param name="context">The context.</param>
        /// <param name="itemHandle">A opaque handle supplied by the node manager when the monitoring was created.</param>
        /// <param name="settings">The settings being used to update the item.</param>
        /// <returns>The initial result for monitoring a data item.</returns>
        protected override DataMonitoringResult ModifyDataMonitoring(
            RequestContext context,
            MonitoredItemHandle itemHandle,
            MonitoredItemModifyRequest settings)
        {
            // Only wrapped handles are handled here; all others go to the base implementation.
            var nodeHandleEx = itemHandle.NodeHandle as NodeAttributeHandleEx;

            // check if this is a monitored attribute.
            if (nodeHandleEx == null)
            {
                return base.ModifyDataMonitoring(context, itemHandle, settings);
            }

            // validate the monitoring parameters.
            var result = Server.ValidateDataMonitoringRequest(
                context,
                itemHandle.NodeHandle,
                null,
                settings.RequestedParameters,
                null);

            if (result.StatusCode.IsBad())
            {
                return result;
            }

            ExternalDataSource datasource = nodeHandleEx.DataSource;
            double oldSamplingInterval = 0;
            double newSamplingInterval = 0;

            // The minimum before and after the change is computed atomically with the update.
            lock (nodeHandleEx.DataSource)
            {
                oldSamplingInterval = datasource.GetMinSamplingInterval();
                newSamplingInterval = datasource.ModifyMonitoring(itemHandle.MonitoredItemId, settings.RequestedParameters.SamplingInterval);
            }

            // check if the sampling rate changed.
            if (oldSamplingInterval != newSamplingInterval)
            {
                OnMonitoringChanged(context, nodeHandleEx, oldSamplingInterval, newSamplingInterval);
            }

            return result;
        }

        /// <summary>
        /// Tells the server to stop monitoring an item.
        /// </summary>
        /// <param name="context">The context.</param>
        /// <param name="itemHandle">A opaque handle supplied by the node manager when the monitoring was created.</param>
        /// <returns>The initial result for monitoring a data item.</returns>
        protected override StatusCode? StopDataMonitoring(
            RequestContext context,
            MonitoredItemHandle itemHandle)
        {
            // Only wrapped handles are handled here; all others go to the base implementation.
            var nodeHandleEx = itemHandle.NodeHandle as NodeAttributeHandleEx;

            // check if this is a monitored attribute.
            if (nodeHandleEx == null)
            {
                return base.StopDataMonitoring(context, itemHandle);
            }

            ExternalDataSource datasource = nodeHandleEx.DataSource;
            double oldSamplingInterval = 0;
            double newSamplingInterval = 0;

            // When the last enabled item is removed, the new minimum is -1, which tells the
            // override that sampling can stop.
            lock (datasource)
            {
                oldSamplingInterval = datasource.GetMinSamplingInterval();
                newSamplingInterval = datasource.StopMonitoring(itemHandle.MonitoredItemId);
            }

            // check if the sampling rate changed.
            if (oldSamplingInterval != newSamplingInterval)
            {
                OnMonitoringChanged(context, nodeHandleEx, oldSamplingInterval, newSamplingInterval);
            }

            // Removing an unknown id still returns Good.
            return StatusCodes.Good;
        }  

        /// <summary>
        /// Tells the server to the monitoring mode for an item.
        /// </summary>
        /// <param name="context">The context.</param>
        /// <param name="itemHandle">A opaque handle supplied by the node manager when the monitoring was created.</param>
        /// <param name="monitoringMode">The new monitoring mode.</param>
        /// <param name="parameters">The current monitoring settings.</param>
        /// <returns>The initial result for monitoring a data item.</returns>
        protected override StatusCode? SetDataMonitoringMode(
            RequestContext context,
            MonitoredItemHandle itemHandle,
            MonitoringMode monitoringMode,
            MonitoringParameters parameters)
        {
            // Only wrapped handles are handled here; all others go to the base implementation.
            var nodeHandleEx = itemHandle.NodeHandle as NodeAttributeHandleEx;

            // check if this is a monitored attribute.
            if (nodeHandleEx == null)
            {
                return base.SetDataMonitoringMode(context, itemHandle, monitoringMode, parameters);
            }

            ExternalDataSource datasource = nodeHandleEx.DataSource;
            double oldSamplingInterval = 0;
            double newSamplingInterval = 0;

            // Changing the mode can change the effective minimum, because disabled items are left
            // out of it.
            lock (datasource)
            {
                oldSamplingInterval = datasource.GetMinSamplingInterval();
                newSamplingInterval = datasource.SetMonitoringMode(itemHandle.MonitoredItemId, monitoringMode);
            }

            // check if the sampling rate changed.
            if (oldSamplingInterval != newSamplingInterval)
            {
                OnMonitoringChanged(context, nodeHandleEx, oldSamplingInterval, newSamplingInterval);
            }

            return StatusCodes.Good;
        }

        #region Private Fields
        private readonly System.Collections.Generic.Dictionary<NodeAttributeId, ExternalDataSource> m_datasources;
        #endregion
    }
}
