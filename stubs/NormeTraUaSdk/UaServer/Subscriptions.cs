// Stand-in for the OPC UA SDK server's subscription engine: SubscriptionManager (subscriptions of
// the sessions, the queue of Publish requests, keep-alives) and Subscription (its monitored items,
// which the node managers feed through DataChangeEventHandler / EventNotificationEventHandler,
// and the notification messages it hands out).
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using NormeTra.UaBase;

namespace NormeTra.UaBase
{
    public class MonitoredItemNotification { public uint ClientHandle { get; set; } public DataValue Value { get; set; } }
    public class DataChangeNotification { public List<MonitoredItemNotification> MonitoredItems { get; set; } = new List<MonitoredItemNotification>(); public DiagnosticInfoCollection DiagnosticInfos { get; set; } = new DiagnosticInfoCollection(); }
    public class EventFieldList { public uint ClientHandle { get; set; } public VariantCollection EventFields { get; set; } = new VariantCollection(); }
    public class EventNotificationList { public List<EventFieldList> Events { get; set; } = new List<EventFieldList>(); }
    public class TransferResultCollection : List<TransferResult> { }
}

namespace NormeTra.UaServer
{
    public class SubscriptionManager : IDisposable
    {
        private readonly ServerManager m_server;
        private readonly SubscriptionLimits m_limits;
        private readonly object m_lock = new object();
        private readonly Dictionary<uint, Subscription> m_subscriptions = new Dictionary<uint, Subscription>();
        private readonly List<(RequestContext Context, IEndpointIncomingRequest Incoming, DateTime Queued)> m_requests = new List<(RequestContext, IEndpointIncomingRequest, DateTime)>();
        private Timer m_timer;
        private long m_lastId;

        public SubscriptionManager(ServerManager server, SubscriptionLimits limits) { m_server = server; m_limits = limits ?? new SubscriptionLimits(); }

        public void Startup() { m_timer = new Timer(_ => OnPublishTimer(), null, 50, 50); }
        public void Shutdown() { m_timer?.Dispose(); m_timer = null; }
        public void Dispose() => Shutdown();

        public void SessionOpened(Session session) { }
        public void SessionActivated(Session session, bool identityChanged) { }

        public void SessionClosed(Session session, bool deleteSubscriptions)
        {
            lock (m_lock)
            {
                m_requests.RemoveAll(r => r.Context.Session == session);
                if (deleteSubscriptions) foreach (var id in m_subscriptions.Values.Where(s => s.SessionId == session.Id).Select(s => s.Id).ToList()) m_subscriptions.Remove(id);
            }
        }

        private double Revise(double interval) => Math.Min(Math.Max(interval, m_limits.MinPublishingInterval), m_limits.MaxPublishingInterval);

        public void CreateSubscription(RequestContext context, double publishingInterval, uint lifetimeCount, uint maxKeepAliveCount, uint maxNotificationsPerPublish,
            bool publishingEnabled, byte priority, out uint subscriptionId, out double revisedPublishingInterval, out uint revisedLifetimeCount, out uint revisedMaxKeepAliveCount)
        {
            lock (m_lock)
            {
                if (m_subscriptions.Count >= m_limits.MaxSubscriptionCount) throw new StatusException(StatusCodes.BadTooManySubscriptions);
                subscriptionId = (uint)Interlocked.Increment(ref m_lastId);
                revisedPublishingInterval = Revise(publishingInterval);
                revisedMaxKeepAliveCount = Math.Max(1, maxKeepAliveCount);
                revisedLifetimeCount = Math.Max(lifetimeCount, 3 * revisedMaxKeepAliveCount);
                m_subscriptions[subscriptionId] = new Subscription(this, subscriptionId, context.SessionId, revisedPublishingInterval, revisedLifetimeCount, revisedMaxKeepAliveCount,
                    maxNotificationsPerPublish == 0 ? m_limits.MaxNotificationsPerPublish : Math.Min(maxNotificationsPerPublish, m_limits.MaxNotificationsPerPublish), publishingEnabled, priority);
            }
        }

        public void ModifySubscription(RequestContext context, uint subscriptionId, double publishingInterval, uint lifetimeCount, uint maxKeepAliveCount,
            uint maxNotificationsPerPublish, byte priority, out double revisedPublishingInterval, out uint revisedLifetimeCount, out uint revisedMaxKeepAliveCount)
        {
            var s = GetSubscription(context, subscriptionId, true);
            revisedPublishingInterval = Revise(publishingInterval);
            revisedMaxKeepAliveCount = Math.Max(1, maxKeepAliveCount);
            revisedLifetimeCount = Math.Max(lifetimeCount, 3 * revisedMaxKeepAliveCount);
            s.Modify(revisedPublishingInterval, revisedLifetimeCount, revisedMaxKeepAliveCount, maxNotificationsPerPublish, priority);
        }

        public void DeleteSubscriptions(RequestContext context, IList<uint> subscriptionIds, out StatusCodeCollection results)
        {
            results = new StatusCodeCollection();
            lock (m_lock)
            {
                foreach (var id in subscriptionIds ?? new uint[0])
                {
                    if (m_subscriptions.TryGetValue(id, out var s) && s.SessionId == context.SessionId) { m_subscriptions.Remove(id); s.Delete(context); results.Add(StatusCodes.Good); }
                    else results.Add(StatusCodes.BadSubscriptionIdInvalid);
                }
            }
        }

        public void SetPublishingMode(RequestContext context, bool publishingEnabled, IList<uint> subscriptionIds, out StatusCodeCollection results)
        {
            results = new StatusCodeCollection();
            foreach (var id in subscriptionIds ?? new uint[0])
            {
                var s = GetSubscription(context, id, false);
                if (s == null) { results.Add(StatusCodes.BadSubscriptionIdInvalid); continue; }
                s.PublishingEnabled = publishingEnabled; results.Add(StatusCodes.Good);
            }
        }

        /// <summary>
        /// In this stub SetTriggering only checks that the triggering item and each linked item
        /// exist in the subscription, and it records no links. A triggering item's report therefore
        /// never causes linked items to be reported. An OPC UA server keeps these links and reports
        /// the linked items whenever the triggering item reports.
        /// </summary>
        public void SetTriggering(RequestContext context, uint subscriptionId, uint triggeringItemId, IList<uint> linksToAdd, IList<uint> linksToRemove,
            out StatusCodeCollection addResults, out StatusCodeCollection removeResults)
        {
            var s = GetSubscription(context, subscriptionId, true);
            if (s.GetMonitoredItem(triggeringItemId) == null) throw new StatusException(StatusCodes.BadMonitoredItemIdInvalid);
            addResults = new StatusCodeCollection((linksToAdd ?? new uint[0]).Select(id => new StatusCode(s.GetMonitoredItem(id) != null ? StatusCodes.Good : StatusCodes.BadMonitoredItemIdInvalid)));
            removeResults = new StatusCodeCollection((linksToRemove ?? new uint[0]).Select(id => new StatusCode(s.GetMonitoredItem(id) != null ? StatusCodes.Good : StatusCodes.BadMonitoredItemIdInvalid)));
        }

        /// <summary>Moves the subscriptions to the session of the context.</summary>
        public void TransferSubscriptions(RequestContext context, IList<uint> subscriptionIds, bool sendInitialValues, out TransferResultCollection results)
        {
            results = new TransferResultCollection();
            lock (m_lock)
            {
                foreach (var id in subscriptionIds ?? new uint[0])
                {
                    if (!m_subscriptions.TryGetValue(id, out var s)) { results.Add(new TransferResult { StatusCode = StatusCodes.BadSubscriptionIdInvalid }); continue; }
                    s.SessionId = context.SessionId;
                    results.Add(new TransferResult { StatusCode = StatusCodes.Good, AvailableSequenceNumbers = new UInt32Collection(s.AvailableSequenceNumbers) });
                }
            }
        }

        public NotificationMessage Republish(RequestContext context, uint subscriptionId, uint retransmitSequenceNumber)
            => GetSubscription(context, subscriptionId, true).Republish(retransmitSequenceNumber) ?? throw new StatusException(StatusCodes.BadMessageNotAvailable);

        public void ResendData(RequestContext context, uint subscriptionId) => GetSubscription(context, subscriptionId, true).ResendData();

        public Subscription GetSubscription(RequestContext context, uint subscriptionId, bool throwIfNotFound)
        {
            lock (m_lock)
            {
                if (m_subscriptions.TryGetValue(subscriptionId, out var s) && (context == null || context.IsDefaultServerContext || s.SessionId == context.SessionId)) return s;
            }
            if (throwIfNotFound) throw new StatusException(StatusCodes.BadSubscriptionIdInvalid);
            return null;
        }

        public IList<Subscription> GetSubscriptions(NodeId sessionId)
        {
            lock (m_lock) return m_subscriptions.Values.Where(s => sessionId == null || s.SessionId == sessionId).ToList();
        }

        /// <summary>Answers the Publish request at once where a subscription of the session has something to send, else queues it.</summary>
        public PublishResponse Publish(RequestContext context, IList<SubscriptionAcknowledgement> acknowledgements, IEndpointIncomingRequest incoming)
        {
            var results = new StatusCodeCollection();
            lock (m_lock)
            {
                foreach (var ack in acknowledgements ?? new SubscriptionAcknowledgement[0])
                    results.Add(m_subscriptions.TryGetValue(ack.SubscriptionId, out var s) && s.SessionId == context.SessionId
                        ? (s.Acknowledge(ack.SequenceNumber) ? StatusCodes.Good : StatusCodes.BadSequenceNumberUnknown) : StatusCodes.BadSubscriptionIdInvalid);
                if (!m_subscriptions.Values.Any(s => s.SessionId == context.SessionId)) throw new StatusException(StatusCodes.BadNoSubscription);
                var ready = m_subscriptions.Values.Where(s => s.SessionId == context.SessionId).OrderByDescending(s => s.Priority).FirstOrDefault(s => s.IsReady(DateTime.UtcNow));
                if (ready == null) { m_requests.Add((context, incoming, DateTime.UtcNow)); return null; }
                return Respond(incoming, ready, results);
            }
        }

        private static PublishResponse Respond(IEndpointIncomingRequest incoming, Subscription subscription, StatusCodeCollection results)
        {
            var message = subscription.Publish(out bool more);
            var response = new PublishResponse
            {
                SubscriptionId = subscription.Id, NotificationMessage = message, MoreNotifications = more, Results = results ?? new StatusCodeCollection(),
                AvailableSequenceNumbers = new UInt32Collection(subscription.AvailableSequenceNumbers)
            };
            incoming.Response = response;
            return response;
        }

        /// <summary>Answers a queued Publish request for the subscription passed as callbackData.</summary>
        public PublishResponse CompletePublish(RequestContext context, IEndpointIncomingRequest incoming, StatusCode error, object callbackData)
        {
            if (StatusCode.IsBad(error)) throw new StatusException(error);
            lock (m_lock) return Respond(incoming, (Subscription)callbackData, null);
        }

        private void OnPublishTimer()
        {
            var due = new List<(RequestContext, IEndpointIncomingRequest, Subscription)>();
            lock (m_lock)
            {
                var now = DateTime.UtcNow;
                for (int ii = 0; ii < m_requests.Count; ii++)
                {
                    var request = m_requests[ii];
                    var ready = m_subscriptions.Values.Where(s => s.SessionId == request.Context.SessionId).OrderByDescending(s => s.Priority).FirstOrDefault(s => s.IsReady(now));
                    if (ready == null) continue;
                    due.Add((request.Context, request.Incoming, ready));
                    ready.Reserve(now);
                    m_requests.RemoveAt(ii--);
                }
            }
            foreach (var (context, incoming, subscription) in due) m_server.EndPublish(context, incoming, StatusCodes.Good, subscription, true);
        }
    }

    /// <summary>A subscription: its monitored items and the notifications they queued, handed out by Publish.</summary>
    public class Subscription
    {
        private sealed class Item
        {
            public MonitoredItemHandle Handle; public uint ClientHandle; public MonitoringMode Mode; public bool IsEvent;
            public EventFilter Filter; public TimestampsToReturn TimestampsToReturn; public DataValue LastValue;
        }

        private readonly SubscriptionManager m_manager;
        private readonly object m_lock = new object();
        private readonly Dictionary<uint, Item> m_items = new Dictionary<uint, Item>();
        private readonly List<MonitoredItemNotification> m_dataChanges = new List<MonitoredItemNotification>();
        private readonly List<EventFieldList> m_events = new List<EventFieldList>();
        private readonly Dictionary<uint, NotificationMessage> m_sent = new Dictionary<uint, NotificationMessage>();
        private uint m_sequenceNumber;
        private DateTime m_lastPublish = DateTime.UtcNow;

        internal Subscription(SubscriptionManager manager, uint id, NodeId sessionId, double publishingInterval, uint lifetimeCount, uint maxKeepAliveCount,
            uint maxNotificationsPerPublish, bool publishingEnabled, byte priority)
        {
            m_manager = manager; Id = id; SessionId = sessionId; PublishingEnabled = publishingEnabled;
            Modify(publishingInterval, lifetimeCount, maxKeepAliveCount, maxNotificationsPerPublish, priority);
            Diagnostics = new SubscriptionDiagnosticsDataType { SessionId = sessionId, SubscriptionId = id };
        }

        public uint Id { get; }
        public NodeId SessionId { get; internal set; }
        public double PublishingInterval { get; private set; }
        /// <summary>
        /// LifetimeCount is stored here but never checked, so in this stub a subscription that
        /// receives no Publish requests lives until its session closes with deleteSubscriptions or
        /// it is deleted. An OPC UA server closes a subscription once LifetimeCount publishing
        /// intervals pass without a Publish request it could answer.
        /// </summary>
        public uint LifetimeCount { get; private set; }
        public uint MaxKeepAliveCount { get; private set; }
        public uint MaxNotificationsPerPublish { get; private set; }
        public bool PublishingEnabled { get; set; }
        public byte Priority { get; private set; }
        public SubscriptionDiagnosticsDataType Diagnostics { get; }
        public object DiagnosticsLock { get; } = new object();

        internal void Modify(double publishingInterval, uint lifetimeCount, uint maxKeepAliveCount, uint maxNotificationsPerPublish, byte priority)
        {
            PublishingInterval = publishingInterval; LifetimeCount = lifetimeCount; MaxKeepAliveCount = maxKeepAliveCount;
            MaxNotificationsPerPublish = maxNotificationsPerPublish; Priority = priority;
        }

        internal IEnumerable<uint> AvailableSequenceNumbers { get { lock (m_lock) return m_sent.Keys.ToList(); } }

        internal bool Acknowledge(uint sequenceNumber) { lock (m_lock) return m_sent.Remove(sequenceNumber); }

        /// <summary>Due when a publishing interval has passed with notifications to send, or the keep-alive count of intervals without any.</summary>
        internal bool IsReady(DateTime now)
        {
            lock (m_lock)
            {
                var elapsed = (now - m_lastPublish).TotalMilliseconds;
                bool pending = PublishingEnabled && (m_dataChanges.Count > 0 || m_events.Count > 0);
                return pending ? elapsed >= PublishingInterval : elapsed >= PublishingInterval * MaxKeepAliveCount;
            }
        }

        internal void Reserve(DateTime now) { lock (m_lock) m_lastPublish = now; }

        /// <summary>The next notification message (a keep-alive without notifications when there is nothing to send).</summary>
        internal NotificationMessage Publish(out bool moreNotifications)
        {
            lock (m_lock)
            {
                m_lastPublish = DateTime.UtcNow;
                var message = new NotificationMessage { PublishTime = DateTime.UtcNow };
                int max = MaxNotificationsPerPublish == 0 ? int.MaxValue : (int)MaxNotificationsPerPublish;
                if (PublishingEnabled && m_dataChanges.Count > 0)
                {
                    var take = m_dataChanges.Take(max).ToList(); m_dataChanges.RemoveRange(0, take.Count); max -= take.Count;
                    message.NotificationData.Add(new ExtensionObject(new DataChangeNotification { MonitoredItems = take }));
                }
                if (PublishingEnabled && m_events.Count > 0 && max > 0)
                {
                    var take = m_events.Take(max).ToList(); m_events.RemoveRange(0, take.Count);
                    message.NotificationData.Add(new ExtensionObject(new EventNotificationList { Events = take }));
                }
                moreNotifications = PublishingEnabled && (m_dataChanges.Count > 0 || m_events.Count > 0);
                if (message.NotificationData.Count > 0)
                {
                    message.SequenceNumber = ++m_sequenceNumber;
                    m_sent[message.SequenceNumber] = message;
                }
                else
                {
                    message.SequenceNumber = m_sequenceNumber + 1;
                }
                return message;
            }
        }

        internal NotificationMessage Republish(uint sequenceNumber) { lock (m_lock) return m_sent.TryGetValue(sequenceNumber, out var m) ? m : null; }

        /// <summary>Queues the last value of every data item again.</summary>
        internal void ResendData()
        {
            lock (m_lock) foreach (var item in m_items.Values.Where(i => !i.IsEvent && i.LastValue != null)) m_dataChanges.Add(new MonitoredItemNotification { ClientHandle = item.ClientHandle, Value = item.LastValue });
        }

        /// <summary>
        /// In this stub, deleting a subscription only empties its local item table and queues. The
        /// node managers are not asked to stop monitoring the items. In OPC UA, deleting a
        /// subscription also deletes all of its monitored items, so their sampling and event
        /// reporting end.
        /// </summary>
        internal void Delete(RequestContext context)
        {
            List<Item> items;
            lock (m_lock) { items = m_items.Values.ToList(); m_items.Clear(); m_dataChanges.Clear(); m_events.Clear(); }
        }

        public MonitoredItemHandle GetMonitoredItem(uint monitoredItemId) { lock (m_lock) return m_items.TryGetValue(monitoredItemId, out var i) ? i.Handle : null; }

        public void GetMonitoredItems(out uint[] serverHandles, out uint[] clientHandles)
        {
            lock (m_lock) { serverHandles = m_items.Keys.ToArray(); clientHandles = m_items.Values.Select(i => i.ClientHandle).ToArray(); }
        }

        private void OnDataChange(RequestContext context, MonitoredItemHandle itemHandle, DataValue value, bool doNotBlockThread)
        {
            lock (m_lock)
            {
                if (!m_items.TryGetValue(itemHandle.MonitoredItemId, out var item)) { m_pending[itemHandle.MonitoredItemId] = value; return; }
                item.LastValue = value;
                if (item.Mode == MonitoringMode.Reporting) m_dataChanges.Add(new MonitoredItemNotification { ClientHandle = item.ClientHandle, Value = value });
            }
        }

        private readonly Dictionary<uint, DataValue> m_pending = new Dictionary<uint, DataValue>();

        private void OnEvent(RequestContext context, MonitoredItemHandle itemHandle, GenericEvent e, bool doNotBlockThread)
        {
            lock (m_lock)
            {
                if (!m_items.TryGetValue(itemHandle.MonitoredItemId, out var item) || item.Mode != MonitoringMode.Reporting) return;
                var fields = new VariantCollection();
                foreach (var clause in item.Filter?.SelectClauses ?? new SimpleAttributeOperandCollection()) fields.Add(e.Get(GenericEvent.ToPath(clause.BrowsePath)));
                m_events.Add(new EventFieldList { ClientHandle = item.ClientHandle, EventFields = fields });
            }
        }

        public StatusCode CreateDataMonitoredItem(RequestContext context, TimestampsToReturn timestampsToReturn, NodeAttributeOperationHandle handle, uint monitoredItemId, MonitoredItemCreateRequest settings)
            => handle.IOManager.BeginStartDataMonitoring(handle, monitoredItemId, settings, OnDataChange);

        public StatusCode CreateEventMonitoredItem(RequestContext context, NotifierOperationHandle handle, uint monitoredItemId, MonitoredItemCreateRequest settings)
            => handle.EventManager.BeginStartEventMonitoring(handle, settings, monitoredItemId, OnEvent);

        /// <summary>Records the item the node manager started; its first value (if already reported) is queued.</summary>
        public MonitoredItemCreateResult CreateDataMonitoredItemComplete(RequestContext context, MonitoredItemHandle itemHandle, DataMonitoringResult result)
        {
            if (result == null || StatusCode.IsBad(result.StatusCode)) return new MonitoredItemCreateResult { StatusCode = result?.StatusCode ?? StatusCodes.BadUnexpectedError };
            lock (m_lock)
            {
                var item = new Item { Handle = itemHandle, ClientHandle = result.ClientHandle, Mode = MonitoringMode.Reporting };
                m_items[itemHandle.MonitoredItemId] = item;
                if (m_pending.TryGetValue(itemHandle.MonitoredItemId, out var first)) { m_pending.Remove(itemHandle.MonitoredItemId); item.LastValue = first; m_dataChanges.Add(new MonitoredItemNotification { ClientHandle = item.ClientHandle, Value = first }); }
            }
            return new MonitoredItemCreateResult { StatusCode = StatusCodes.Good, MonitoredItemId = itemHandle.MonitoredItemId, RevisedSamplingInterval = result.RevisedSamplingInterval, RevisedQueueSize = result.RevisedQueueSize, FilterResult = result.FilterResult == null ? null : new ExtensionObject(result.FilterResult) };
        }

        public MonitoredItemCreateResult CreateEventMonitoredItemComplete(RequestContext context, MonitoredItemHandle itemHandle, EventMonitoringResult result)
        {
            if (result == null || StatusCode.IsBad(result.StatusCode)) return new MonitoredItemCreateResult { StatusCode = result?.StatusCode ?? StatusCodes.BadUnexpectedError };
            lock (m_lock) m_items[itemHandle.MonitoredItemId] = new Item { Handle = itemHandle, ClientHandle = result.ClientHandle, Mode = MonitoringMode.Reporting, IsEvent = true, Filter = result.Filter };
            return new MonitoredItemCreateResult { StatusCode = StatusCodes.Good, MonitoredItemId = itemHandle.MonitoredItemId, RevisedQueueSize = result.RevisedQueueSize, FilterResult = result.FilterResult == null ? null : new ExtensionObject(result.FilterResult) };
        }

        /// <summary>
        /// The timestampsToReturn argument is neither passed on nor stored here. Items in this stub
        /// therefore queue each DataValue exactly as the node manager reported it. In OPC UA, the
        /// item's timestamps setting decides which of the source and server timestamps are returned
        /// to the client.
        /// </summary>
        public StatusCode ModifyDataMonitoredItem(RequestContext context, TimestampsToReturn timestampsToReturn, MonitoredItemOperationHandle operationHandle, MonitoredItemModifyRequest settings)
            => operationHandle.IOManager.BeginModifyDataMonitoring(operationHandle, settings);

        public StatusCode ModifyEventMonitoredItem(RequestContext context, MonitoredItemOperationHandle operationHandle, MonitoredItemModifyRequest settings)
            => operationHandle.EventManager.BeginModifyEventMonitoring(operationHandle, settings);

        public MonitoredItemModifyResult ModifyDataMonitoredItemComplete(RequestContext context, MonitoredItemOperationHandle operationHandle, TimestampsToReturn timestampsToReturn, DataMonitoringResult result)
        {
            if (result != null && !StatusCode.IsBad(result.StatusCode)) lock (m_lock) if (m_items.TryGetValue(operationHandle.MonitoredItemId, out var item)) item.ClientHandle = result.ClientHandle;
            return new MonitoredItemModifyResult { StatusCode = result?.StatusCode ?? StatusCodes.BadUnexpectedError, RevisedSamplingInterval = result?.RevisedSamplingInterval ?? 0, RevisedQueueSize = result?.RevisedQueueSize ?? 0, FilterResult = result?.FilterResult == null ? null : new ExtensionObject(result.FilterResult) };
        }

        public MonitoredItemModifyResult ModifyEventMonitoredItemComplete(RequestContext context, MonitoredItemOperationHandle operationHandle, EventMonitoringResult result)
        {
            if (result != null && !StatusCode.IsBad(result.StatusCode)) lock (m_lock) if (m_items.TryGetValue(operationHandle.MonitoredItemId, out var item)) { item.ClientHandle = result.ClientHandle; item.Filter = result.Filter ?? item.Filter; }
            return new MonitoredItemModifyResult { StatusCode = result?.StatusCode ?? StatusCodes.BadUnexpectedError, RevisedQueueSize = result?.RevisedQueueSize ?? 0, FilterResult = result?.FilterResult == null ? null : new ExtensionObject(result.FilterResult) };
        }

        public StatusCode DeleteMonitoredItem(RequestContext context, MonitoredItemOperationHandle operationHandle)
            => operationHandle.NotifierHandle != null ? operationHandle.EventManager.BeginStopEventMonitoring(operationHandle) : operationHandle.IOManager.BeginStopDataMonitoring(operationHandle);

        public StatusCode DeleteMonitoredItemComplete(RequestContext context, MonitoredItemOperationHandle operationHandle, StatusCode result)
        {
            lock (m_lock) m_items.Remove(operationHandle.MonitoredItemId);
            return result;
        }

        public StatusCode SetMonitoringMode(RequestContext context, MonitoredItemOperationHandle operationHandle, MonitoringMode monitoringMode)
        {
            lock (m_lock) if (m_items.TryGetValue(operationHandle.MonitoredItemId, out var item)) item.Mode = monitoringMode;
            return operationHandle.NotifierHandle != null ? operationHandle.EventManager.BeginSetEventMonitoringMode(operationHandle, monitoringMode, null)
                : operationHandle.IOManager.BeginSetDataMonitoringMode(operationHandle, monitoringMode, null);
        }

        public StatusCode SetMonitoringModeComplete(RequestContext context, MonitoredItemOperationHandle operationHandle, StatusCode result) => result;
    }
}
