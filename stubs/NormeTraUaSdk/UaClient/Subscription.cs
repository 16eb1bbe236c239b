// Stand-in for the OPC UA SDK client's Subscription and monitored items (MonitoredItem,
// DataMonitoredItem, EventMonitoredItem) with their notifications. Without a network stack
// there is no Publish service: a created subscription samples its data items through the
// session's Read at the publishing interval and reports the values that changed (status,
// value, timestamp per DataChangeTrigger; absolute deadband). Event items are started on the
// server once the subscription is created (again on a new session); the server hands their
// events back, and Subscription.DeliverEvents raises NewEvents with them.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using NormeTra.UaBase;

namespace NormeTra.UaClient
{
    /// <summary>
    /// Keeps a subscription's monitored items in one list under a single lock. Each item gets an id
    /// one above the list's count when added. CreateMonitoredItems first reads each node's NodeId
    /// attribute and rejects an item only when that read returns a bad status other than
    /// BadAttributeIdInvalid; if the session is disconnected or the read throws a StatusException,
    /// every item is accepted. While an event item is being started, its server id is held as 0 in
    /// m_serverEventItems, and StopEventItems skips zero ids. Sample sets an interlocked flag so
    /// that overlapping timer ticks return at once, and it reads only data items in Reporting mode.
    /// LastValue changes only when IsChange reports a change; once MaxNotificationsPerPublish is
    /// reached the loop stops, so later items keep their old LastValue and are compared again on
    /// the next tick.
    /// </summary>
    public class MonitoredItem
    {
        protected MonitoredItem(NodeId nodeId, uint attributeId) { NodeId = nodeId; AttributeId = attributeId; }
        public NodeId NodeId { get; set; }
        public uint AttributeId { get; set; }
        public string IndexRange { get; set; }
        public object UserData { get; set; }
        public uint QueueSize { get; set; } = 1;
        public bool DiscardOldest { get; set; } = true;
        public double SamplingInterval { get; set; } = -1;
        public MonitoringMode MonitoringMode { get; set; } = MonitoringMode.Reporting;
        public uint MonitoredItemId { get; internal set; }
        public uint ClientHandle { get; internal set; }
        public StatusCode LastError { get; internal set; }
        public Subscription Subscription { get; internal set; }
    }

    public class DataMonitoredItem : MonitoredItem
    {
        public DataMonitoredItem(NodeId nodeId) : base(nodeId, Attributes.Value) { }
        public DataMonitoredItem(NodeId nodeId, uint attributeId) : base(nodeId, attributeId) { }
        public DataChangeTrigger DataChangeTrigger { get; set; } = DataChangeTrigger.StatusValue;
        public DeadbandType DeadbandType { get; set; } = DeadbandType.None;
        public double Deadband { get; set; }
        public DataValue LastValue { get; internal set; }

        /// <summary>True when the new value is to be reported against the last one.</summary>
        internal bool IsChange(DataValue value)
        {
            var last = LastValue;
            if (last == null) return true;
            if (last.StatusCode.Code != value.StatusCode.Code) return true;
            if (DataChangeTrigger == DataChangeTrigger.Status) return false;
            if (DataChangeTrigger == DataChangeTrigger.StatusValueTimestamp && last.SourceTimestamp != value.SourceTimestamp) return true;
            if (DeadbandType == DeadbandType.Absolute && Deadband > 0 && IsNumber(last.Value) && IsNumber(value.Value))
                return Math.Abs(Convert.ToDouble(last.Value) - Convert.ToDouble(value.Value)) > Deadband;
            return !last.WrappedValue.Equals(value.WrappedValue);
        }

        private static bool IsNumber(object o) => o is sbyte || o is byte || o is short || o is ushort || o is int || o is uint || o is long || o is ulong || o is float || o is double;
    }

    public class EventMonitoredItem : MonitoredItem
    {
        public EventMonitoredItem(NodeId nodeId) : base(nodeId, Attributes.EventNotifier) { }
        public ItemEventFilter Filter { get; set; }
        public EventFilterResult FilterErrors { get; set; }
    }

    public class DataChange
    {
        public DataMonitoredItem MonitoredItem { get; set; }
        public DataValue Value { get; set; }
    }

    public class NewEvent
    {
        public EventMonitoredItem MonitoredItem { get; set; }
        public List<Variant> Event { get; set; } = new List<Variant>();

        /// <summary>The field the filter selected under that browse path (none: the ConditionId), or the default.</summary>
        public T Get<T>(T defaultValue, params QualifiedName[] browsePath)
            => MonitoredItem?.Filter == null ? defaultValue : MonitoredItem.Filter.GetValue(Event, defaultValue, browsePath);

        /// <summary>The field the filter selected under that name or browse path, or T's default.</summary>
        public T Get<T>(string browseName) => Get(default(T), new QualifiedName(browseName));
        public T Get<T>(params QualifiedName[] browsePath) => Get(default(T), browsePath);
    }

    public class DataChangedEventArgs : EventArgs { public List<DataChange> DataChanges { get; } = new List<DataChange>(); }
    public class NewEventsEventArgs : EventArgs { public List<NewEvent> Events { get; } = new List<NewEvent>(); }
    public delegate void DataChangedEventHandler(Subscription subscription, DataChangedEventArgs e);
    public delegate void NewEventsEventHandler(Subscription subscription, NewEventsEventArgs e);

    public class Subscription : IDisposable
    {
        private static int s_nextId;
        private readonly object m_lock = new object();
        private readonly List<MonitoredItem> m_items = new List<MonitoredItem>();
        private readonly Dictionary<EventMonitoredItem, uint> m_serverEventItems = new Dictionary<EventMonitoredItem, uint>();
        private NodeId m_eventSessionId;
        private Timer m_timer;
        private int m_sampling;

        public Subscription(Session session)
        {
            Session = session ?? throw new ArgumentNullException(nameof(session));
            DefaultRequestSettings = new RequestSettings();
        }

        public Session Session { get; }
        public double PublishingInterval { get; set; } = 1000;
        public double MaxKeepAliveTime { get; set; } = 10000;
        public double Lifetime { get; set; } = 60000;
        public uint MaxNotificationsPerPublish { get; set; }
        public byte Priority { get; set; }
        public bool PublishingEnabled { get; set; } = true;
        public object UserData { get; set; }
        public RequestSettings DefaultRequestSettings { get; set; }
        public uint SubscriptionId { get; private set; }
        public SubscriptionConnectionStatus ConnectionStatus { get; private set; } = SubscriptionConnectionStatus.Deleted;
        public StatusCode LastError { get; private set; }
        public MonitoredItem[] MonitoredItems { get { lock (m_lock) return m_items.ToArray(); } }

        public event DataChangedEventHandler DataChanged;
        public event NewEventsEventHandler NewEvents;

        public void Create() => Create(null);

        public void Create(RequestSettings settings)
        {
            lock (m_lock)
            {
                if (ConnectionStatus == SubscriptionConnectionStatus.Created) return;
                if (!Session.IsConnected)
                    throw new StatusException(StatusCodes.BadNotConnected, "The session is not connected.");
                SubscriptionId = (uint)Interlocked.Increment(ref s_nextId);
                ConnectionStatus = SubscriptionConnectionStatus.Created;
                StartTimer();
            }
            // Outside the subscription's lock: the session takes its own lock first when it updates subscriptions.
            Session.AddSubscription(this);
            StartEventItems();
        }

        public void Delete() => Delete(null);

        public void Delete(RequestSettings settings)
        {
            List<uint> eventItems;
            lock (m_lock)
            {
                m_timer?.Dispose(); m_timer = null;
                if (ConnectionStatus == SubscriptionConnectionStatus.Deleted) return;
                ConnectionStatus = SubscriptionConnectionStatus.Deleted;
                eventItems = m_serverEventItems.Values.ToList();
                m_serverEventItems.Clear();
            }
            Session.RemoveSubscription(this);
            StopEventItems(eventItems, settings);
        }

        public List<StatusCode> CreateMonitoredItems(IList<MonitoredItem> monitoredItems) => CreateMonitoredItems(monitoredItems, null);

        /// <summary>Adds the items; an item whose node does not exist on the server gets BadNodeIdUnknown and is not added.</summary>
        public List<StatusCode> CreateMonitoredItems(IList<MonitoredItem> monitoredItems, RequestSettings settings)
        {
            var results = new List<StatusCode>();
            if (monitoredItems == null || monitoredItems.Count == 0) return results;
            var checks = new List<ReadValueId>();
            foreach (var item in monitoredItems) checks.Add(new ReadValueId { NodeId = item.NodeId, AttributeId = Attributes.NodeId });
            List<DataValue> exists = null;
            if (Session.IsConnected)
            {
                try { exists = Session.Read(checks, 0, TimestampsToReturn.Neither, settings ?? DefaultRequestSettings); } catch (StatusException) { exists = null; }
            }
            lock (m_lock)
            {
                for (int ii = 0; ii < monitoredItems.Count; ii++)
                {
                    var item = monitoredItems[ii];
                    StatusCode status = exists != null && exists[ii].StatusCode.IsBad() && exists[ii].StatusCode.Code != StatusCodes.BadAttributeIdInvalid
                        ? exists[ii].StatusCode : new StatusCode(StatusCodes.Good);
                    item.LastError = status;
                    if (status.IsGood())
                    {
                        item.Subscription = this;
                        item.MonitoredItemId = (uint)(m_items.Count + 1);
                        item.ClientHandle = item.MonitoredItemId;
                        m_items.Add(item);
                    }
                    results.Add(status);
                }
            }
            StartEventItems();
            return results;
        }

        public List<StatusCode> DeleteMonitoredItems(IList<MonitoredItem> monitoredItems) => DeleteMonitoredItems(monitoredItems, null);

        public List<StatusCode> DeleteMonitoredItems(IList<MonitoredItem> monitoredItems, RequestSettings settings)
        {
            var results = new List<StatusCode>();
            var eventItems = new List<uint>();
            lock (m_lock)
            {
                foreach (var item in monitoredItems)
                {
                    bool removed = m_items.Remove(item);
                    if (removed) item.Subscription = null;
                    if (item is EventMonitoredItem e && m_serverEventItems.TryGetValue(e, out var id)) { m_serverEventItems.Remove(e); eventItems.Add(id); }
                    results.Add(removed ? StatusCodes.Good : StatusCodes.BadMonitoredItemIdInvalid);
                }
            }
            StopEventItems(eventItems, settings);
            return results;
        }

        /// <summary>Called by the session when the connection changes.</summary>
        internal void UpdateStatus(SubscriptionConnectionStatus status, StatusCode error)
        {
            lock (m_lock)
            {
                if (ConnectionStatus == SubscriptionConnectionStatus.Deleted) return;
                ConnectionStatus = status; LastError = error;
                if (status == SubscriptionConnectionStatus.Created) StartTimer();
            }
            // Called under the session's lock: the event items are started again (on a new session) from the thread pool.
            if (status == SubscriptionConnectionStatus.Created) ThreadPool.QueueUserWorkItem(_ => StartEventItems());
        }

        /// <summary>Starts the event items on the server that it does not run for this session yet; their events come back through DeliverEvents.</summary>
        private void StartEventItems()
        {
            List<EventMonitoredItem> items;
            lock (m_lock)
            {
                if (ConnectionStatus != SubscriptionConnectionStatus.Created || !Session.IsConnected) return;
                // Items started on an earlier session ended with it.
                if (m_eventSessionId != Session.SessionId) { m_serverEventItems.Clear(); m_eventSessionId = Session.SessionId; }
                items = m_items.OfType<EventMonitoredItem>().Where(i => !m_serverEventItems.ContainsKey(i)).ToList();
                foreach (var item in items) m_serverEventItems[item] = 0;
            }
            foreach (var item in items)
            {
                var filter = new EventFilter { SelectClauses = new SimpleAttributeOperandCollection(item.Filter?.SelectClauses), WhereClause = item.Filter?.WhereClause ?? new ContentFilter() };
                try
                {
                    uint id = Session.CreateEventMonitoredItem(item.NodeId, filter, fields => DeliverEvents(item, new[] { new List<Variant>(fields) }), DefaultRequestSettings);
                    bool kept;
                    lock (m_lock) { kept = m_serverEventItems.ContainsKey(item); if (kept) m_serverEventItems[item] = id; }
                    // Deleted while it was being started.
                    if (!kept) StopEventItems(new List<uint> { id }, null);
                }
                catch (Exception e)
                {
                    item.LastError = new StatusCode(e);
                    lock (m_lock) m_serverEventItems.Remove(item);
                }
            }
        }

        private void StopEventItems(List<uint> ids, RequestSettings settings)
        {
            foreach (var id in ids.Where(i => i != 0))
            {
                try { Session.DeleteEventMonitoredItem(id, settings ?? DefaultRequestSettings); }
                catch (Exception) { }
            }
        }

        /// <summary>Hands events to the event items of this subscription (the server side pushes them).</summary>
        public void DeliverEvents(EventMonitoredItem item, IEnumerable<List<Variant>> events)
        {
            var args = new NewEventsEventArgs();
            foreach (var fields in events) args.Events.Add(new NewEvent { MonitoredItem = item, Event = fields });
            if (args.Events.Count > 0) NewEvents?.Invoke(this, args);
        }

        private void StartTimer()
        {
            if (m_timer != null) return;
            int period = (int)Math.Max(10, PublishingInterval);
            m_timer = new Timer(_ => Sample(), null, 0, period);
        }

        /// <summary>One publishing cycle: reads the sampled items and reports the changes.</summary>
        internal void Sample()
        {
            if (Interlocked.Exchange(ref m_sampling, 1) != 0) return;
            try
            {
                List<DataMonitoredItem> items = new List<DataMonitoredItem>();
                lock (m_lock)
                {
                    if (ConnectionStatus != SubscriptionConnectionStatus.Created || !PublishingEnabled) return;
                    foreach (var item in m_items) if (item is DataMonitoredItem d && d.MonitoringMode == MonitoringMode.Reporting) items.Add(d);
                }
                if (items.Count == 0 || !Session.IsConnected) return;
                var nodes = new List<ReadValueId>();
                foreach (var item in items) nodes.Add(new ReadValueId { NodeId = item.NodeId, AttributeId = item.AttributeId, IndexRange = item.IndexRange });
                List<DataValue> values;
                try { values = Session.Read(nodes, 0, TimestampsToReturn.Both, DefaultRequestSettings); }
                catch (Exception e) { LastError = new StatusCode(e); return; }
                var args = new DataChangedEventArgs();
                for (int ii = 0; ii < items.Count && ii < values.Count; ii++)
                {
                    if (!items[ii].IsChange(values[ii])) continue;
                    items[ii].LastValue = values[ii];
                    args.DataChanges.Add(new DataChange { MonitoredItem = items[ii], Value = values[ii] });
                    if (MaxNotificationsPerPublish > 0 && args.DataChanges.Count >= MaxNotificationsPerPublish) break;
                }
                if (args.DataChanges.Count > 0) DataChanged?.Invoke(this, args);
            }
            finally { Interlocked.Exchange(ref m_sampling, 0); }
        }

        public void Dispose() => Delete();
    }
}
