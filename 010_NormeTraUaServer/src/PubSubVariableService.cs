/*
 * Lets the published data set supervisor receive data changes and events from this server's own
 * address space and write values back, sending every request through the server's internal client.
 * MonitorDataItems and MonitorEvents each build monitored items and create them under a request
 * context made from the caller's locales and roles. Each returns a disposable whose disposal
 * deletes those same items with that same context. GetVariableWriter binds the internal client and
 * a role-based context into a Writer, which writes values and reads the extended access level. The
 * server and its internal client are captured once in the constructor and shared by all calls.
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
    /// A service that allows to monitor variables from the server object.
    /// </summary>
    /// <remarks>
    /// The service is used by the published data set supervisor (PDSS) to get the values for the published data sets.
    /// </remarks>
    internal class PubSubVariableService : IPubSubVariableService
    {
        #region Ctor
        /// <summary>
        /// Creates a new instance of the monitoring variable service.
        /// </summary>
        public PubSubVariableService(ServerManager server)
        {
            // Cached here so that the creation and later deletion of monitored items, and all
            // writes and reads, use the same internal client instance.
            m_server = server;
            m_client = server.InternalClient;
        }
        #endregion

        #region IPubSubVariableService Members
        /// <summary>
        /// Monitor a list of data items.
        /// </summary>
        public IDisposable MonitorDataItems(
            PublishedVariableDataType[] variables,
            string[] preferredLocales,
            NodeId[] roles,
            Action<int, DataValue> handler)
        {
            // Build the list of monitored items.
            var items = new List<InternalClientFullDataMonitoredItem>(variables.Length);
            // One shared callback serves every item. The item's position in the variables array
            // travels as CallbackData and is unboxed here, so the handler learns which published
            // variable changed; a change on the third variable arrives with callbackData 2 and
            // calls handler(2, value).
            InternalClientDataChangeEventHandler callback = (ct, itemHandle, dataChange, callbackData) =>
            {
                var index = (int)callbackData;
                var value = dataChange.Value;
                handler(index, value);
            };

            // The index advances in step with the foreach, so each item's CallbackData equals its
            // variable's array position; the increment must stay at the end of the loop body.
            int index = 0;
            foreach (var variable in variables)
            {
                // Each item copies the published variable's node, attribute, index range and
                // sampling hint. Up to 12 values are queued, and when the queue is full the oldest
                // is dropped.
                var item = new InternalClientFullDataMonitoredItem {
                    NodeId = variable.PublishedVariable,
                    AttributeId = variable.AttributeId,
                    IndexRange = variable.IndexRange,
                    SamplingInterval = variable.SamplingIntervalHint,
                    QueueSize = 12,
                    DiscardOldest = true,
                    Callback = callback,
                    CallbackData = index,
                };

                // A deadband filter is attached only when a deadband type other than None is
                // given; otherwise the item is created with no data change filter.
                if (variable.DeadbandType != (uint)DeadbandType.None)
                {
                    item.Filter = new DataChangeFilter {
                        DeadbandType = variable.DeadbandType,
                        DeadbandValue = variable.DeadbandValue
                    };
                }

                items.Add(item);
                index++;
            }

            // Create the monitored items.
            RequestContext requestContext = GetRequestContext(preferredLocales, roles);
            // The items are created under the same request context that disposal later uses, so
            // the resolved roles apply to both creation and deletion.
            List<MonitoredItemCreateResult> monitoredItems = m_client
                .CreateDataMonitoredItems(requestContext, items);
            // The ids are captured now so that the returned handle deletes exactly the items made
            // by this call.
            List<uint> ids = monitoredItems.Select(r => r.MonitoredItemId).ToList();

            // Return the handle for stopping and releasing monitored items.
            return new AnonymousDisposable(
                () => m_client.DeleteDataMonitoredItems(requestContext, ids));
        }

        /// <summary>
        /// Monitors the events for an object.
        /// </summary>
        public IDisposable MonitorEvents(
            NodeId eventNotifier,
            ContentFilter filter,
            SimpleAttributeOperand[] selectedFields,
            string[] preferredLocales,
            NodeId[] roles,
            Action<Variant[]> handler)
        {
            // A single monitored item is created on eventNotifier; the where clause filters events
            // and the select clauses reduce each event to the chosen fields before the handler
            // sees it.
            RequestContext requestContext = GetRequestContext(preferredLocales, roles);
            List<MonitoredItemCreateResult> monitoredItems = m_client.CreateEventMonitoredItems(
                requestContext,
                [
                    new InternalClientFullEventMonitoredItem {
                        NodeId = eventNotifier,
                        QueueSize = 12,
                        DiscardOldest = true,
                        CallbackData = handler,
                        Callback = (ct, itemHandle, evList, callbackData) =>
                        {
                            var callback = (Action<Variant[]>)callbackData;
                            // The handler gets the event fields as an array, in the order of the
                            // select clauses.
                            handler(evList.EventFields.ToArray());
                        },
                        Filter = new EventFilter {
                            WhereClause = filter,
                            SelectClauses = selectedFields
                        }
                    }
                ]);
            // Disposal goes through DeleteEventMonitoredItems for this one event item, not through
            // the data item path.
            List<uint> ids = monitoredItems.Select(r => r.MonitoredItemId).ToList();

            // Return the handle for stopping and releasing monitored items.
            return new AnonymousDisposable(
                () => m_client.DeleteEventMonitoredItems(requestContext, ids));
        }
        #endregion

        #region Private Methods
        /// <summary>
        /// Builds a context with a fixed user name token whose roles the server resolves from the
        /// given role NodeIds, so access to the monitored, written or read nodes is checked against
        /// those roles. A null locale array becomes empty, and the service type stays Unknown.
        /// </summary>
        private RequestContext GetRequestContext(string[] preferredLocales, NodeId[] roles)
        {
            string[] preferredLocalesNonNull = preferredLocales ?? [];
            var userIdentity = new UserIdentity {
                TokenType = UserTokenType.UserName,
                UserName = "InternalClient",
                RoleIds = m_server.GetRoleIds(roles).ToArray()
            };
            var requestContext = new RequestContext(
                m_server,
                preferredLocalesNonNull,
                userIdentity,
                ServiceType.Unknown,
                null);
            return requestContext;
        }

        /// <summary>
        /// Gets the IPubSubVariableWriter.
        /// </summary>
        public IPubSubVariableWriter GetVariableWriter(NodeId[] roles)
        {
            // Writers take no locales, so null is passed and becomes an empty array. The context
            // is built once and reused for every write and read on the returned writer.
            var requestContext = GetRequestContext(null, roles);
            return new Writer(m_client, requestContext);
        }

        /// <summary>
        /// Holds the internal client and the role-based context for the writer's lifetime and keeps
        /// no other state.
        /// </summary>
        class Writer(
            ServerInternalClient client,
            RequestContext requestContext) : IPubSubVariableWriter
        {
            private readonly ServerInternalClient m_client = client;
            private readonly RequestContext m_requestContext = requestContext;

            public List<StatusCode> WriteValues(
                IList<WriteValue> valuesToWrite)
            {
                return m_client.Write(m_requestContext, valuesToWrite);
            }

            public List<AccessLevelExType> ReadAccessLevel(
                IList<NodeId> nodeIds)
            {
                // Builds one read request per node for the AccessLevelEx attribute; no timestamps
                // are requested.
                var valuesToRead = nodeIds.Select(nodeId => new ReadValueId {
                    NodeId = nodeId,
                    AttributeId = Attributes.AccessLevelEx
                }).ToList();
                var dataValues = m_client.Read(
                    m_requestContext,
                    TimestampsToReturn.Neither,
                    valuesToRead);
                // Results come back in request order, so the list lines up with nodeIds; each
                // value is read as a uint and cast to the flag type.
                var accessLevels = dataValues.Select(dv =>
                    (AccessLevelExType)dv.GetValue<uint>()).ToList();
                return accessLevels;
            }
        }

        private readonly ServerInternalClient m_client;
        private readonly ServerManager m_server;
        #endregion
    }
}
