// Stand-in for the SDK's internal client monitored items: the server watching its own variables and
// events without a session. Data items are sampled on a timer (reads through the node managers) and
// report a change of value or status, with an absolute deadband when one is given; event items
// receive the events reported to their notifier (or to any notifier, for the Server object) with the
// selected fields. Where clauses of event filters are not evaluated.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using NormeTra.UaBase;

namespace NormeTra.UaServer
{
    public delegate void InternalClientDataChangeEventHandler(RequestContext context, MonitoredItemHandle itemHandle, MonitoredItemNotification dataChange, object callbackData);
    public delegate void InternalClientEventNotificationEventHandler(RequestContext context, MonitoredItemHandle itemHandle, EventFieldList eventFields, object callbackData);

    public class InternalClientFullDataMonitoredItem
    {
        public NodeId NodeId { get; set; }
        public uint AttributeId { get; set; } = Attributes.Value;
        public string IndexRange { get; set; }
        public double SamplingInterval { get; set; }
        public uint QueueSize { get; set; } = 1;
        public bool DiscardOldest { get; set; } = true;
        public MonitoringFilter Filter { get; set; }
        public InternalClientDataChangeEventHandler Callback { get; set; }
        public object CallbackData { get; set; }
    }

    public class InternalClientFullEventMonitoredItem
    {
        public NodeId NodeId { get; set; }
        public uint QueueSize { get; set; } = 1;
        public bool DiscardOldest { get; set; } = true;
        public EventFilter Filter { get; set; }
        public InternalClientEventNotificationEventHandler Callback { get; set; }
        public object CallbackData { get; set; }
    }

    public partial class ServerInternalClient
    {
        private const double MinimumSamplingInterval = 50;
        private readonly object m_itemsLock = new object();
        private readonly Dictionary<uint, Timer> m_dataItems = new Dictionary<uint, Timer>();
        private readonly Dictionary<uint, InternalClientFullEventMonitoredItem> m_eventItems = new Dictionary<uint, InternalClientFullEventMonitoredItem>();
        private uint m_lastItemId;

        public List<MonitoredItemCreateResult> CreateDataMonitoredItems(RequestContext context, IList<InternalClientFullDataMonitoredItem> items)
        {
            var results = new List<MonitoredItemCreateResult>();
            foreach (var item in items)
            {
                var first = ReadAttribute(context, item.NodeId, item.AttributeId);
                if (first == null || first.StatusCode.Code == StatusCodes.BadNodeIdUnknown || first.StatusCode.Code == StatusCodes.BadAttributeIdInvalid)
                {
                    results.Add(new MonitoredItemCreateResult { StatusCode = first?.StatusCode ?? StatusCodes.BadNodeIdUnknown });
                    continue;
                }
                uint id = Interlocked.Increment(ref m_lastItemId);
                double interval = Math.Max(MinimumSamplingInterval, item.SamplingInterval);
                DataValue last = null;
                var gate = new object();
                void Sample(object state)
                {
                    if (!Monitor.TryEnter(gate)) return;
                    try
                    {
                        // Only the whole attribute is read, and IndexRange is never applied; an
                        // OPC UA Part 4 monitored item with an IndexRange samples just that range
                        // of an array.
                        var value = ReadAttribute(context, item.NodeId, item.AttributeId);
                        if (value == null || !Changed(last, value, item.Filter as DataChangeFilter)) return;
                        last = value;
                        item.Callback?.Invoke(context, null, new MonitoredItemNotification { Value = value }, item.CallbackData);
                    }
                    catch (Exception e) { TraceBase<TraceServerModuleInfo>.Error(e, "Internal monitored item {0} failed.", id); }
                    finally { Monitor.Exit(gate); }
                }
                lock (m_itemsLock) m_dataItems[id] = new Timer(Sample, null, 0, (int)interval);
                // QueueSize and DiscardOldest only set RevisedQueueSize. Sample hands each change
                // straight to the callback, whereas a Part 4 monitored item buffers up to
                // QueueSize values between notifications.
                results.Add(new MonitoredItemCreateResult { StatusCode = StatusCodes.Good, MonitoredItemId = id, RevisedSamplingInterval = interval, RevisedQueueSize = Math.Max(1, item.QueueSize) });
            }
            return results;
        }

        public List<StatusCode> DeleteDataMonitoredItems(RequestContext context, IList<uint> monitoredItemIds)
        {
            var results = new List<StatusCode>();
            foreach (var id in monitoredItemIds)
            {
                Timer timer;
                lock (m_itemsLock) { if (m_dataItems.TryGetValue(id, out timer)) m_dataItems.Remove(id); }
                timer?.Dispose();
                results.Add(timer != null ? StatusCodes.Good : StatusCodes.BadMonitoredItemIdInvalid);
            }
            return results;
        }

        public List<MonitoredItemCreateResult> CreateEventMonitoredItems(RequestContext context, IList<InternalClientFullEventMonitoredItem> items)
        {
            var results = new List<MonitoredItemCreateResult>();
            foreach (var item in items)
            {
                uint id = Interlocked.Increment(ref m_lastItemId);
                lock (m_itemsLock) m_eventItems[id] = item;
                results.Add(new MonitoredItemCreateResult { StatusCode = StatusCodes.Good, MonitoredItemId = id, RevisedQueueSize = Math.Max(1, item.QueueSize) });
            }
            return results;
        }

        public List<StatusCode> DeleteEventMonitoredItems(RequestContext context, IList<uint> monitoredItemIds)
        {
            var results = new List<StatusCode>();
            foreach (var id in monitoredItemIds)
            {
                bool removed;
                lock (m_itemsLock) removed = m_eventItems.Remove(id);
                results.Add(removed ? StatusCodes.Good : StatusCodes.BadMonitoredItemIdInvalid);
            }
            return results;
        }

        /// <summary>Hands a reported event to the internal event items of its notifier (all events for the Server object).</summary>
        internal void DeliverEvent(NodeId notifierId, GenericEvent e)
        {
            List<InternalClientFullEventMonitoredItem> targets;
            lock (m_itemsLock) targets = m_eventItems.Values.Where(i => i.NodeId == ObjectIds.Server || i.NodeId == notifierId).ToList();
            foreach (var item in targets)
            {
                var fields = new VariantCollection();
                foreach (var operand in item.Filter?.SelectClauses ?? new SimpleAttributeOperandCollection())
                    fields.Add(e.Get(GenericEvent.ToPath((IEnumerable<QualifiedName>)operand.BrowsePath ?? Array.Empty<QualifiedName>())));
                try { item.Callback?.Invoke(m_server?.DefaultRequestContext, null, new EventFieldList { EventFields = fields }, item.CallbackData); }
                catch (Exception ex) { TraceBase<TraceServerModuleInfo>.Error(ex, "Internal event item failed."); }
            }
        }

        public List<StatusCode> Write(RequestContext context, IList<WriteValue> valuesToWrite)
            => valuesToWrite.Select(w => WriteAttribute(context, w.NodeId, w.AttributeId, w.Value?.WrappedValue ?? Variant.Null)).ToList();

        private static bool Changed(DataValue last, DataValue value, DataChangeFilter filter)
        {
            if (last == null) return true;
            if (last.StatusCode.Code != value.StatusCode.Code) return true;
            // Only an absolute deadband is applied here. A percent deadband, which Part 4 measures
            // against the variable's EURange, and the filter's Trigger are not read, so any change
            // of status or value reports.
            if (filter != null && filter.DeadbandType == (uint)DeadbandType.Absolute && IsNumber(last.WrappedValue.Value) && IsNumber(value.WrappedValue.Value))
                return Math.Abs(Convert.ToDouble(last.WrappedValue.Value) - Convert.ToDouble(value.WrappedValue.Value)) > filter.DeadbandValue;
            return !Equals(last.WrappedValue.Value, value.WrappedValue.Value) && !(last.WrappedValue.Value is Array a && value.WrappedValue.Value is Array b && a.Length == b.Length && a.Cast<object>().SequenceEqual(b.Cast<object>()));
        }

        private static bool IsNumber(object v) => v is sbyte || v is byte || v is short || v is ushort || v is int || v is uint || v is long || v is ulong || v is float || v is double;
    }
}
