// Stand-in for the OPC UA SDK server's DataSamplingManager: the node values a data monitored item
// asks for are read through the node manager's read path at the item's sampling interval, and a
// value that changed (value, status or source timestamp) goes to the item's callback.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using NormeTra.UaBase;

namespace NormeTra.UaServer
{
    public class DataSamplingManager : IDataSamplingManager, IDisposable
    {
        private sealed class SampledItem
        {
            public RequestContext Context;
            public MonitoredItemHandle ItemHandle;
            public ReadValueId ReadValueId;
            public DataChangeEventHandler Callback;
            public double SamplingInterval;
            public MonitoringMode Mode = MonitoringMode.Reporting;
            public DataValue LastValue;
            public DateTime NextSample;
        }

        private readonly ServerManager m_server;
        private readonly object m_lock = new object();
        private readonly Dictionary<MonitoredItemHandle, SampledItem> m_items = new Dictionary<MonitoredItemHandle, SampledItem>();
        private Timer m_timer;
        private const double MinimumInterval = 50;

        public DataSamplingManager(ServerManager server) { m_server = server; }

        /// <summary>
        /// In OPC UA Part 4, a requested sampling interval of 0 means the fastest practical rate
        /// and -1 means the subscription's publishing interval. This stub gives both, and any other
        /// value at or below zero, 100 ms (twice MinimumInterval), and raises positive requests
        /// below 50 to 50; for example, 20 becomes 50.
        /// </summary>
        private static double Revise(double requested) => requested <= 0 ? MinimumInterval * 2 : Math.Max(requested, MinimumInterval);

        /// <summary>Starts sampling the item; returns the sampling interval it gets.</summary>
        public double StartMonitoring(RequestContext context, MonitoredItemHandle itemHandle, MonitoredItemCreateRequest request, DataChangeEventHandler callback)
        {
            var item = new SampledItem
            {
                Context = context, ItemHandle = itemHandle, ReadValueId = request.ItemToMonitor, Callback = callback,
                SamplingInterval = Revise(request.RequestedParameters?.SamplingInterval ?? 0), Mode = request.MonitoringMode, NextSample = DateTime.UtcNow
            };
            lock (m_lock)
            {
                m_items[itemHandle] = item;
                if (m_timer == null) m_timer = new Timer(_ => Sample(), null, (int)MinimumInterval, (int)MinimumInterval);
            }
            return item.SamplingInterval;
        }

        public double ModifyMonitoring(RequestContext context, MonitoredItemHandle itemHandle, MonitoredItemModifyRequest settings)
        {
            lock (m_lock)
            {
                if (!m_items.TryGetValue(itemHandle, out var item)) return 0;
                item.SamplingInterval = Revise(settings?.RequestedParameters?.SamplingInterval ?? item.SamplingInterval);
                return item.SamplingInterval;
            }
        }

        public void SetMonitoringMode(MonitoredItemHandle itemHandle, MonitoringMode monitoringMode)
        {
            lock (m_lock) if (m_items.TryGetValue(itemHandle, out var item)) item.Mode = monitoringMode;
        }

        public void StopMonitoring(MonitoredItemHandle itemHandle)
        {
            lock (m_lock)
            {
                m_items.Remove(itemHandle);
                if (m_items.Count == 0) { m_timer?.Dispose(); m_timer = null; }
            }
        }

        public void SessionActivated(Session session) { }

        /// <summary>The items of a closed session stop being sampled.</summary>
        public void SessionClosed(Session session)
        {
            lock (m_lock) foreach (var key in m_items.Where(p => p.Value.Context?.Session == session).Select(p => p.Key).ToList()) m_items.Remove(key);
        }

        private void Sample()
        {
            List<SampledItem> due;
            var now = DateTime.UtcNow;
            lock (m_lock)
            {
                due = m_items.Values.Where(i => i.Mode != MonitoringMode.Disabled && i.NextSample <= now).ToList();
                foreach (var item in due) item.NextSample = now.AddMilliseconds(item.SamplingInterval);
            }
            foreach (var item in due) Read(item);
        }

        private void Read(SampledItem item)
        {
            var nodeHandle = item.ItemHandle.NodeHandle;
            var ioManager = nodeHandle?.IOManager;
            if (ioManager == null) return;
            ReadCompleteEventHandler done = (operation, data, value, doNotBlock) => OnSampled(item, value);
            if (StatusCode.IsBad(ioManager.BeginDataTransaction(item.Context ?? m_server.DefaultRequestContext, 1, 0, TimestampsToReturn.Both, TransactionType.Read, done, null, out var transaction))) return;
            var operation = new NodeAttributeOperationHandle(nodeHandle) { Index = 0, Transaction = transaction };
            var error = ioManager.BeginRead(operation, item.ReadValueId ?? new ReadValueId { NodeId = nodeHandle.NodeId, AttributeId = nodeHandle.AttributeId });
            ioManager.FinishDataTransaction(transaction);
            if (StatusCode.IsBad(error)) OnSampled(item, new DataValue(new StatusCode(error.Code)));
        }

        private void OnSampled(SampledItem item, DataValue value)
        {
            if (value == null) return;
            bool changed;
            lock (m_lock)
            {
                var last = item.LastValue;
                changed = last == null || last.StatusCode != value.StatusCode || last.SourceTimestamp != value.SourceTimestamp || !TypeUtils.IsEqual(last.Value, value.Value);
                item.LastValue = value;
            }
            if (changed && item.Mode == MonitoringMode.Reporting) item.Callback?.Invoke(item.Context, item.ItemHandle, value, true);
        }

        public void Dispose()
        {
            lock (m_lock) { m_timer?.Dispose(); m_timer = null; m_items.Clear(); }
        }
    }
}
