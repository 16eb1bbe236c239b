// The BaseNodeManager members of IIOManager, IHistoryReadEventManager, IHistoryUpdateEventManager,
// IHistoryUpdateDataManager and IAdvancedNodeManager that none of the BaseNodeManager files holds,
// in the pattern of the ones they hold: a transaction collects what its
// Begin calls queue, and Finish hands the lists to the Finish*/list overload of its type.
namespace NormeTra.UaServer
{
    public partial class BaseNodeManager
    {
        public virtual StatusCode BeginDataTransaction(RequestContext context, uint totalItemCountHint, double maxAge, TimestampsToReturn timestampsToReturn,
            TransactionType transactionType, Delegate callback, object callbackData, out TransactionHandle handle)
        {
            // Nothing here checks the hint against the items queued later. The handle carries the
            // request's max age, timestamp choice and callback to the Finish step, and this base
            // version always reports Good.
            handle = new DataTransactionHandle(context, transactionType, maxAge, timestampsToReturn, callback, callbackData) { ExpectedItemCount = totalItemCountHint };
            return StatusCodes.Good;
        }

        public virtual void FinishDataTransaction(TransactionHandle transaction)
        {
            // A null transaction throws before any dispatch, so it is never marked done.
            if (transaction == null) throw new ArgumentNullException(nameof(transaction));

            try
            {
                // The switch has no default. A transaction type other than these six reaches no
                // Finish overload and is only marked done by the finally block.
                switch (transaction.TransactionType)
                {
                    case TransactionType.Read: FinishReadTransaction(transaction); break;
                    case TransactionType.Write: FinishWriteTransaction(transaction); break;
                    case TransactionType.CreateMonitoredItems: FinishStartDataMonitoringTransaction(transaction); break;
                    case TransactionType.ModifyMonitoredItems: FinishModifyDataMonitoringTransaction(transaction); break;
                    case TransactionType.DeleteMonitoredItems: FinishStopDataMonitoringTransaction(transaction); break;
                    case TransactionType.SetMonitoringMode: FinishSetDataMonitoringModeTransaction(transaction); break;
                }
            }
            finally
            {
                // Done is set in the finally block, so a transaction whose Finish overload throws
                // is still marked done before the exception leaves this method.
                transaction.Done = true;
            }
        }

        public StatusCode BeginHistoryReadEventTransaction(RequestContext context, uint totalItemCountHint, TransactionType transactionType, ReadEventDetails details,
            Delegate callback, object callbackData, out HistoryEventTransactionHandle handle)
        {
            // The read details are kept on the transaction handle, not on each operation, so every
            // read queued into this transaction shares them.
            handle = new HistoryEventTransactionHandle(context, transactionType, callback, callbackData) { ExpectedItemCount = totalItemCountHint, Details = details };
            return StatusCodes.Good;
        }

        public StatusCode BeginHistoryReadEvent(HistoryEventOperationHandle operationHandle, HistoryReadValueId notifierToRead)
        {
            // The handle is passed with ?. so that a null handle still reaches
            // CheckEventOperation, which throws ArgumentNullException for it. A denied access
            // comes back as a status, not as an exception.
            var transaction = CheckEventOperation(operationHandle, operationHandle?.ReadManager, UserAccessMask.ReadDataHistory, out var denied);
            // A denied operation returns before anything is queued, so
            // FinishHistoryReadEventTransaction never calls back for it.
            if (denied != null) return denied.Value;
            transaction.HistoryEventHandles.Add(operationHandle);
            transaction.Add(notifierToRead);
            return StatusCodes.Good;
        }

        /// <summary>This node manager keeps no event history: each queued read completes with BadHistoryOperationUnsupported.</summary>
        public void FinishHistoryReadEventTransaction(HistoryEventTransactionHandle transaction)
        {
            // The callback given to BeginHistoryReadEventTransaction must be a
            // HistoryReadEventCompleteEventHandler, because it is cast here once per queued
            // operation. With nothing queued, no callback runs and the transaction is only marked
            // done.
            foreach (var operation in transaction.HistoryEventHandles)
            {
                ((HistoryReadEventCompleteEventHandler)transaction.Callback)(operation, transaction.CallbackData, new HistoryReadResult { StatusCode = StatusCodes.BadHistoryOperationUnsupported }, false);
            }
            // Once Done is set, CheckEventOperation rejects any further Begin call whose handle
            // points at this transaction.
            transaction.Done = true;
        }

        public StatusCode BeginHistoryUpdateEventTransaction(RequestContext context, uint totalItemCountHint, TransactionType transactionType,
            Delegate callback, object callbackData, out HistoryEventTransactionHandle handle)
        {
            // Unlike the read transaction, no details are stored. BeginHistoryUpdateEvent and
            // BeginHistoryDeleteEvent each bring their own settings per operation.
            handle = new HistoryEventTransactionHandle(context, transactionType, callback, callbackData) { ExpectedItemCount = totalItemCountHint };
            return StatusCodes.Good;
        }

        public StatusCode BeginHistoryUpdateEvent(HistoryEventOperationHandle operationHandle, UpdateEventDetails settings)
        {
            // Updates are checked against the handle's UpdateManager and need UpdateDataHistory
            // access.
            var transaction = CheckEventOperation(operationHandle, operationHandle?.UpdateManager, UserAccessMask.UpdateDataHistory, out var denied);
            if (denied != null) return denied.Value;
            transaction.HistoryEventHandles.Add(operationHandle);
            transaction.Add(settings);
            return StatusCodes.Good;
        }

        public StatusCode BeginHistoryDeleteEvent(HistoryEventOperationHandle operationHandle, DeleteEventDetails settings)
        {
            // Deletes also go through the UpdateManager but need DeleteDataHistory access. They
            // share HistoryEventHandles with updates, so FinishHistoryUpdateEventTransaction
            // answers both alike.
            var transaction = CheckEventOperation(operationHandle, operationHandle?.UpdateManager, UserAccessMask.DeleteDataHistory, out var denied);
            if (denied != null) return denied.Value;
            transaction.HistoryEventHandles.Add(operationHandle);
            transaction.Add(settings);
            return StatusCodes.Good;
        }

        /// <summary>This node manager keeps no event history: each queued update or delete completes with BadHistoryOperationUnsupported.</summary>
        public void FinishHistoryUpdateEventTransaction(HistoryEventTransactionHandle transaction)
        {
            // The callback must be a HistoryUpdateEventCompleteEventHandler. Each queued update or
            // delete gets exactly one call.
            foreach (var operation in transaction.HistoryEventHandles)
            {
                ((HistoryUpdateEventCompleteEventHandler)transaction.Callback)(operation, transaction.CallbackData, new HistoryUpdateResult { StatusCode = StatusCodes.BadHistoryOperationUnsupported }, false);
            }
            transaction.Done = true;
        }

        /// <summary>
        /// Argument faults throw, in this order: null handle, wrong manager, then a missing or
        /// finished transaction. Only a failed user-access check is returned through denied, so the
        /// caller can report it as a per-operation status.
        /// </summary>
        private HistoryEventTransactionHandle CheckEventOperation(HistoryEventOperationHandle operationHandle, object manager, UserAccessMask access, out StatusCode? denied)
        {
            if (operationHandle == null) throw new ArgumentNullException(nameof(operationHandle));
            // ReferenceEquals compares identity: a handle routed to another manager instance fails
            // even if that instance is equal in value.
            if (!ReferenceEquals(manager, this)) throw new ArgumentException("HistoryEventOperationHandle passed to wrong history manager", nameof(operationHandle));
            var transaction = operationHandle.Transaction as HistoryEventTransactionHandle;
            // The as cast makes a handle from a non-event transaction count as not valid, the same
            // as a null transaction or one already done.
            if (transaction == null || transaction.Done) throw new ArgumentException("Transaction for HistoryEventOperationHandle is not valid.", nameof(operationHandle));
            denied = null;
            // A node without a UserAccessManager is not restricted, so denied stays null.
            if (operationHandle.NodeHandle.UserAccessManager != null && !operationHandle.NodeHandle.UserAccessManager.HasAccess(transaction.Context, operationHandle.NodeHandle, access))
            {
                denied = StatusCodes.BadUserAccessDenied;
            }
            return transaction;
        }

        /// <summary>Queues a delete at the given times; FinishHistoryUpdateDataTransaction passes it to HistoryDeleteAtTime.</summary>
        public StatusCode BeginHistoryDeleteAtTime(HistoryDataOperationHandle operationHandle, DeleteAtTimeDetails details)
        {
            // These are the same checks CheckEventOperation makes, written inline for data
            // handles, plus a null check on the details.
            if (operationHandle == null) throw new ArgumentNullException(nameof(operationHandle));
            if (details == null) throw new ArgumentNullException(nameof(details));
            if (!ReferenceEquals(operationHandle.UpdateManager, this)) throw new ArgumentException("HistoryDataOperationHandle passed to wrong IHistoryUpdateDataManager", nameof(operationHandle));
            var transaction = operationHandle.Transaction as HistoryDataTransactionHandle;
            if (transaction == null || transaction.Done) throw new ArgumentException("Transaction for HistoryDataOperationHandle is not valid.", nameof(operationHandle));

            if (operationHandle.NodeHandle.UserAccessManager != null &&
                !operationHandle.NodeHandle.UserAccessManager.HasAccess(transaction.Context, operationHandle.NodeHandle, UserAccessMask.DeleteDataHistory))
            {
                // As with the event operations, a denied delete is not queued, so
                // HistoryDeleteAtTime never receives it.
                return StatusCodes.BadUserAccessDenied;
            }

            transaction.HistoryDataHandles.Add(operationHandle);
            transaction.Add(details);
            return StatusCodes.Good;
        }

        public T ReadValue<T>(RequestContext context, NodeAttributeHandle nodeHandle, QualifiedName componentName, T defaultValue)
            => ReadValue(context, nodeHandle, new[] { componentName }, defaultValue);

        /// <summary>The value of the variable at the browse path below the node; the default where it is missing, bad or of another type.</summary>
        public T ReadValue<T>(RequestContext context, NodeAttributeHandle nodeHandle, QualifiedName[] browsePath, T defaultValue)
        {
            // A null or empty path yields the node itself, so ReadValue then reads that node's own
            // Value.
            var variable = FindComponent(nodeHandle, browsePath);
            if (variable == null) return defaultValue;
            // The handle is built as InMemory with NodeData set to the found node, so
            // ReadAttribute reads from that node under the caller's context.
            var value = ReadAttribute(context, new NodeAttributeHandle(this, this, this, variable.NodeId, Attributes.Value) { Type = NodeAttributesType.InMemory, NodeData = variable });
            // The type must match the boxed value exactly. For example, a stored Int32 of 5 read
            // as ReadValue<double> fails the is test and returns the default. A null value also
            // returns the default.
            return value != null && !StatusCode.IsBad(value.StatusCode) && value.Value is T typed ? typed : defaultValue;
        }

        public StatusCode WriteValue(RequestContext context, NodeAttributeHandle nodeHandle, QualifiedName componentName, Variant valueToWrite)
            => WriteValue(context, nodeHandle, new[] { componentName }, valueToWrite);

        /// <summary>Writes the value of the variable at the browse path below the node through the regular write path.</summary>
        public StatusCode WriteValue(RequestContext context, NodeAttributeHandle nodeHandle, QualifiedName[] browsePath, Variant valueToWrite)
        {
            var variable = FindComponent(nodeHandle, browsePath);
            // A missing component is reported as a status rather than thrown. Only a null
            // nodeHandle throws, in FindComponent.
            if (variable == null) return StatusCodes.BadNodeIdUnknown;
            var result = WriteAttribute(context, new NodeAttributeHandle(this, this, this, variable.NodeId, Attributes.Value) { Type = NodeAttributesType.InMemory, NodeData = variable }, valueToWrite);
            // WriteAttribute yields null on success, which this method reports as Good.
            return result ?? StatusCodes.Good;
        }

        /// <summary>The default access restrictions of the namespace (from its NamespaceMetadata), where it has some.</summary>
        protected bool TryGetDefaultAccessRestrictions(ushort namespaceIndex, out AccessRestrictionType restrictions)
        {
            restrictions = AccessRestrictionType.None;
            // Until the default dictionary exists, or where it has no entry for the index, the
            // method returns false with None.
            return m_defaultAccessRestrictions != null && m_defaultAccessRestrictions.TryGetValue(namespaceIndex, out restrictions);
        }

        /// <summary>The node's own access restrictions, else those its namespace sets by default.</summary>
        protected bool TryGetAccessRestriction(Node node, out AccessRestrictionType restrictions)
        {
            restrictions = AccessRestrictionType.None;
            if (node == null) return false;
            // A node's own setting wins even when it is None. The namespace default is consulted
            // only when the node has none set.
            if (node.IsAccessRestrictionSet) { restrictions = (AccessRestrictionType)node.AccessRestrictions; return true; }
            // For example, a node in namespace 2 with no restrictions of its own, where namespace
            // 2 defaults to EncryptionRequired, yields true with EncryptionRequired.
            return TryGetDefaultAccessRestrictions(node.NodeId.NamespaceIndex, out restrictions);
        }

        /// <summary>Keeps the history continuation point in the session; the client gets its id.</summary>
        protected byte[] SaveContinuationPoint(RequestContext context, HistoryContinuationPoint continuationPoint)
        {
            // Without a session there is nowhere to keep the point, so the request fails with
            // BadNoContinuationPoints.
            if (context?.Session == null) throw new StatusException(StatusCodes.BadNoContinuationPoints);
            context.Session.SaveHistoryContinuationPoint(continuationPoint);
            // The bytes of the point's Id are what LoadContinuationPoint later hands back to
            // RestoreHistoryContinuationPoint.
            return continuationPoint.Id.ToByteArray();
        }

        /// <summary>Takes the continuation point back from the session; null where it has none under the id.</summary>
        protected HistoryContinuationPoint LoadContinuationPoint(RequestContext context, byte[] continuationPoint)
            => context?.Session?.RestoreHistoryContinuationPoint(continuationPoint);

        /// <summary>Clears the timestamps the request did not ask for.</summary>
        protected static DataValue RemoveTimestampsIfRequired(DataValue value, TimestampsToReturn timestampsToReturn) => value?.ApplyTimestampFilter(timestampsToReturn);

        /// <summary>Deleting raw history: null queues the operation for the transaction's end.</summary>
        protected virtual HistoryUpdateResult HistoryDeleteRaw(RequestContext context, HistoryDataHandle nodeHandle, DeleteRawModifiedDetails details) => null;

        /// <summary>This node manager keeps no history: each queued delete completes with BadNotSupported.</summary>
        protected virtual void HistoryDeleteRaw(RequestContext context, HistoryDataTransactionHandle transaction, IList<HistoryDataOperationHandle> operationHandles, IList<DeleteRawModifiedDetails> details)
        {
            // The details are not used. Each queued operation gets one callback with
            // BadNotSupported; a subclass overrides this to delete real history.
            foreach (var operation in operationHandles)
                ((HistoryUpdateDataCompleteEventHandler)transaction.Callback)(operation, transaction.CallbackData, new HistoryUpdateResult { StatusCode = StatusCodes.BadNotSupported }, false);
        }

        protected virtual void HistoryDeleteAtTime(RequestContext context, HistoryDataTransactionHandle transaction, IList<HistoryDataOperationHandle> operationHandles, IList<DeleteAtTimeDetails> details)
        {
            // Every delete queued by BeginHistoryDeleteAtTime ends here with BadNotSupported
            // unless a subclass overrides this method.
            foreach (var operation in operationHandles)
                ((HistoryUpdateDataCompleteEventHandler)transaction.Callback)(operation, transaction.CallbackData, new HistoryUpdateResult { StatusCode = StatusCodes.BadNotSupported }, false);
        }

        // The value and non-value writes as the model binding calls them (no index range).
        private StatusCode WriteValue(RequestContext context, NodeAttributeHandle nodeHandle, DataValue value) => WriteValue(context, nodeHandle, value, null);
        /// <summary>
        /// A null index range means the whole attribute is written.
        /// </summary>
        private StatusCode WriteNonValue(RequestContext context, NodeAttributeHandle nodeHandle, uint attributeId, DataValue value) => WriteNonValue(context, nodeHandle, attributeId, value, null);

        /// <summary>BaseModelChangeEventType: the address space changed without details of what.</summary>
        private static readonly NodeId s_baseModelChangeEventType = new NodeId(2132u);

        /// <summary>
        /// Writes the new version of a bound collection into its NodeVersion property and reports a
        /// GeneralModelChangeEvent for the node that owns the property, with the given verb.
        /// </summary>
        private void NotifyModelChange(NodeAttributeHandle nodeVersionHandle, int version, ModelChangeStructureVerbMask verb)
        {
            // With no NodeVersion handle, neither the version write nor the event happens.
            if (nodeVersionHandle == null) return;
            // The server's default context is used, not a client's, so the write is not made under
            // any caller's user rights.
            var context = Server.DefaultRequestContext;
            // NodeVersion holds a string, so the number is written as text, for example 7 becomes
            // "7".
            Write(context, nodeVersionHandle, null, new DataValue { Value = version.ToString() });

            // The owner is the target of the property node's first inverse HasProperty reference,
            // that is, its parent.
            var owner = FindInMemoryNode(nodeVersionHandle.NodeId)?.References
                .FirstOrDefault(r => r.IsInverse && r.ReferenceTypeId == ReferenceTypeIds.HasProperty)?.TargetId;
            // Where the property is not in memory or has no such parent reference, the NodeVersion
            // node itself is reported as affected.
            var affected = owner != null ? owner.ToNodeId(Server.NamespaceUris) : nodeVersionHandle.NodeId;
            var evt = new GenericEvent(Server.FilterManager);
            evt.Initialize(null, ObjectTypeIds.GeneralModelChangeEventType, ObjectIds.Server, "Server", EventSeverity.Low, "The address space has changed.");
            evt.Set("Changes", new Variant(new[]
            {
                new ModelChangeStructureDataType { Affected = affected, AffectedType = (FindInMemoryNode(affected) as InstanceNode)?.TypeDefinitionId, Verb = (byte)verb }
            }));
            Server.ReportEvent(evt);
        }

        /// <summary>
        /// Reports that a bound collection was reset: a BaseModelChangeEvent at the Server object,
        /// which tells clients to browse again without naming the nodes that changed.
        /// </summary>
        private void NotifyCollectionChanged()
        {
            var evt = new GenericEvent(Server.FilterManager);
            // Unlike NotifyModelChange, no Changes field is set, so the event names no affected
            // node.
            evt.Initialize(null, s_baseModelChangeEventType, ObjectIds.Server, "Server", EventSeverity.Low, "The address space has changed.");
            Server.ReportEvent(evt);
        }

        private Node FindComponent(NodeAttributeHandle nodeHandle, QualifiedName[] browsePath)
        {
            if (nodeHandle == null) throw new ArgumentNullException(nameof(nodeHandle));
            // The hierarchical search starts at the given node and follows hierarchical references
            // one path element at a time.
            return browsePath == null || browsePath.Length == 0
                ? FindInMemoryNode(nodeHandle.NodeId)
                : FindInMemoryNode(nodeHandle.NodeId, ReferenceTypeIds.HierarchicalReferences, false, browsePath);
        }
    }
}
