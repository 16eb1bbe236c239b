/*
 * Implements the read, write and monitoring-start steps of the node manager for single attributes.
 * GetUserAccessLevel turns the user's value and history rights into access-level bits. Mapped
 * nodes are read through their mapper, then narrowed by index range and data encoding. Writes pass
 * the node's AccessLevel, AccessLevelEx, WriteMask and user-permission checks, then go to the
 * in-memory or mapped path by handle type; each path notifies monitored items when it succeeds.
 * m_lock guards in-memory node updates and the monitored-item lookup, and each MappedNode's own
 * Lock serializes reads and writes of that mapping.
 */
#region Using Directives

using System;
using System.Collections.Generic;
using System.Security.Cryptography;
using System.Threading;
using System.Linq;

using NormeTra.UaBase;
using NormeTra.UaServer;
#endregion

namespace NormeTra.UaServer
{
    /// <summary>
    /// A node manager for a server that exposes several variables.
    /// </summary>
    public partial class BaseNodeManager
    {
        #region Protected Methods

        /// <summary>
        /// Gets the user access level for the specified node.
        /// </summary>
        protected byte GetUserAccessLevel(RequestContext context, NodeId nodeId)
        {
            // Starts at zero, so a node with no usable handle or access manager reports no access;
            // each granted right ORs in its bit.
            byte accessLevel = 0;

            NodeAttributeHandle nodeHandle = null;
            // The handle is fetched for the Value attribute; if the lookup fails or the handle has
            // no access manager, the read and write bits stay clear.
            StatusCode error = GetNodeHandle(context, nodeId, Attributes.Value, out nodeHandle);

            if (StatusCode.IsGood(error) && nodeHandle.UserAccessManager != null)
            {
                if (nodeHandle.UserAccessManager.HasAccess(context, nodeHandle, UserAccessMask.Read))
                {
                    // 0x01 is the read bit.
                    accessLevel |= 0x01;
                }

                if (nodeHandle.UserAccessManager.HasAccess(context, nodeHandle, UserAccessMask.Write))
                {
                    // One write right grants three bits at once: 0x02, plus timestamp and status
                    // write, so read plus write gives 0x01 | 0x02 | 0x40 | 0x20 = 0x63.
                    accessLevel |= 0x02;
                    accessLevel |= 0x40; // timestamp write
                    accessLevel |= 0x20; // status write
                }
            }

            HistoryDataHandle historyHandle = null;
            // History rights are checked apart from value rights, so a node whose value handle
            // fails can still get the history bits.
            error = GetHistoryDataHandle(context, nodeId, out historyHandle);

            if (StatusCode.IsGood(error) && historyHandle.UserAccessManager != null)
            {
                if (historyHandle.UserAccessManager.HasAccess(context, historyHandle, UserAccessMask.ReadDataHistory))
                {
                    // 0x04 is the history read bit.
                    accessLevel |= 0x04;
                }

                // Any one of update, delete or insert rights sets the single 0x08 bit.
                if (historyHandle.UserAccessManager.HasAccess(context, historyHandle, UserAccessMask.UpdateDataHistory) ||
                    historyHandle.UserAccessManager.HasAccess(context, historyHandle, UserAccessMask.DeleteDataHistory) ||
                    historyHandle.UserAccessManager.HasAccess(context, historyHandle, UserAccessMask.InsertDataHistory))
                {
                    accessLevel |= 0x08;
                }
            }

            // A user with only read and history-read rights gets 0x01 | 0x04 = 0x05.
            return accessLevel;
        }
        #endregion

        #region Private Methods

        /// <summary>
        /// Reads a node that is mapped to another data source in a synchronous way.
        /// </summary>
        /// <param name="context">The request context.</param>
        /// <param name="nodeHandle">The node handle</param>
        /// <param name="indexRange">Index range to read</param>
        /// <param name="dataEncoding">Data encoding to use</param>
        /// <returns>The data value read from the mapped source.</returns>
        private DataValue ReadMappedNode(
            RequestContext context, 
            NodeAttributeHandle nodeHandle, 
            string indexRange, 
            QualifiedName dataEncoding)
        {
            // The trace call is guarded, so no message is built while data tracing is off.
            if (TraceBase<TraceServerModuleInfo>.IncludeData)
            {
                TraceBase<TraceServerModuleInfo>.Data("=> BaseNodeManager.ReadInMemoryNode({0}", nodeHandle);
            }

            try
            {
                // Mapped handles carry their MappedNode in UserData; any other object gives
                // BadNodeIdUnknown as a status-only value.
                MappedNode mappedNode = nodeHandle.UserData as MappedNode;

                if (mappedNode == null)
                {
                    return new DataValue(StatusCodes.BadNodeIdUnknown);
                }

                StatusCode error;

                // A true result ends the read with the status placed in error, returned as a
                // DataValue rather than thrown.
                if (CannotPassNodeAccessChecks(context, nodeHandle, UserAccessMask.Read, out error))
                {
                    return new DataValue(error);
                }


                DataValue value = null;

                // The same per-node lock is taken by WriteMappedNode, so a read never sees a
                // half-done ranged write of this mapping.
                lock (mappedNode.Lock)
                {
                    // A bad status stored on the mapping is returned as is, and the mapper is not
                    // called at all.
                    if (StatusCode.IsBad(mappedNode.Mapping.StatusCode))
                    {
                        return new DataValue(mappedNode.Mapping.StatusCode);
                    }

                    // Only the mapper call runs under the lock; range, encoding and Translate run
                    // after it is released.
                    value = mappedNode.Mapper.GetValue(context, mappedNode.Mapping);
                }

                // The helper is called only when a range or an encoding is actually requested.
                if (!String.IsNullOrEmpty(indexRange) || !QualifiedName.IsNull(dataEncoding))
                {
                    value = ApplyIndexRangeAndEncoding(nodeHandle, value, indexRange, dataEncoding);
                }

                // Translate is applied to every value that gets this far, with or without a range.
                value = Translate(context, value);

                return value;
            }
            catch (Exception e)
            {
                // Only an exception whose InnerException is a StatusException becomes a status
                // value; any other exception, including one with no inner exception, is rethrown.
                StatusException se = e.InnerException as StatusException;

                if (se != null)
                {
                    return new DataValue(se.StatusCode);
                }

                throw;
            }
            finally
            {
                // The exit trace sits in finally, so it is written on early returns and on
                // exceptions too.
                if (TraceBase<TraceServerModuleInfo>.IncludeData)
                {
                    TraceBase<TraceServerModuleInfo>.Data("<= BaseNodeManager.ReadInMemoryNode({0}", nodeHandle);
                }
            }
        }

        /// <summary>
        /// Applies an index range to a value read from a node.
        /// </summary>
        /// <param name="handle">The node handle.</param>
        /// <param name="input">The value before the index range is applied.</param>
        /// <param name="indexRange">The index range to apply.</param>
        /// <param name="dataEncoding">The data encoding to apply.</param>
        /// <returns>The value with the index range applied.</returns>
        protected DataValue ApplyIndexRangeAndEncoding(
            NodeAttributeHandle handle, 
            DataValue input,
            string indexRange,
            QualifiedName dataEncoding)
        {
            // With no range and no encoding the input object itself is returned unchanged.
            if (String.IsNullOrEmpty(indexRange) && QualifiedName.IsNull(dataEncoding))
            {
                return input;
            }

            // Range and encoding apply only to the Value attribute; when both are given for
            // another attribute, BadIndexRangeInvalid is reported before BadDataEncodingInvalid.
            if (handle.AttributeId != Attributes.Value)
            {
                if (!String.IsNullOrEmpty(indexRange))
                {
                    return new DataValue(StatusCodes.BadIndexRangeInvalid);
                }

                return new DataValue(StatusCodes.BadDataEncodingInvalid);
            }

            // The checks that need the handle are done, so the overload without a handle finishes
            // the work.
            return ApplyIndexRangeAndEncoding(input, indexRange, dataEncoding);
        }
        #endregion

        #region Proptected Methods
        /// <summary>
        /// Applies an index range to a value read from a node.
        /// </summary>
        /// <param name="input">The value before the index range is applied.</param>
        /// <param name="indexRange">The index range to apply.</param>
        /// <param name="dataEncoding">The data encoding to apply. Use QualifedName.Null to ignore encoding.</param>
        /// <returns>The value with the index range applied.</returns>
        protected DataValue ApplyIndexRangeAndEncoding(
            DataValue input,
            string indexRange,
            QualifiedName dataEncoding)
        {
            // Same early exit as the handle overload, so callers without a handle can call this
            // one directly.
            if (String.IsNullOrEmpty(indexRange) && QualifiedName.IsNull(dataEncoding))
            {
                return input;
            }

            if (!String.IsNullOrEmpty(indexRange))
            {
                try
                {
                    // Parse can throw on malformed text; the catch below turns that into a
                    // status-only DataValue.
                    NumericRange numericRange = NumericRange.Parse(indexRange);

                    object value = input.Value;

                    // ApplyRange replaces value by ref with the selected part; in OPC UA range
                    // syntax "1:2" on [10, 20, 30] gives [20, 30].
                    StatusCode error = numericRange.ApplyRange(ref value);

                    if (StatusCode.IsBad(error))
                    {
                        return new DataValue(error);
                    }

                    // The caller's DataValue is changed in place: it keeps its status and
                    // timestamps, and the narrowed value keeps the original TypeInfo.
                    input.WrappedValue = new Variant(value, input.WrappedValue.TypeInfo);
                }
                catch (Exception e)
                {
                    // Any failure while parsing or applying the range gives a DataValue holding
                    // only the status built from the exception.
                    return new DataValue(new StatusCode(e));
                }
            }
                        
            // Encoding runs after the range, so it sees the narrowed value.
            if (!QualifiedName.IsNull(dataEncoding))
            {
                return ApplyDataEncoding(input, dataEncoding);
            }
                        
            return input;
        }

        /// <summary>
        /// Applies the data encoding to the input value. 
        /// </summary>
        /// <param name="input">The input data value</param>
        /// <param name="dataEncoding">The data encoding to apply.</param>
        virtual protected DataValue ApplyDataEncoding(DataValue input, QualifiedName dataEncoding)
        {
            // EncodeableObject.ApplyDataEncoding replaces the raw value by ref, using the server's
            // message context.
            object value = input.Value;

            StatusCode error = EncodeableObject.ApplyDataEncoding(
                m_server.MessageContext,
                dataEncoding,
                ref value);

            // On failure input is untouched and a status-only DataValue is returned instead.
            if (StatusCode.IsBad(error))
            {
                return new DataValue(error);
            }

            // On success input is changed in place and keeps its original TypeInfo, status and
            // timestamps.
            input.WrappedValue = new Variant(value, input.WrappedValue.TypeInfo);

            return input;
        }

        /// <summary>
		/// Overide to implement commit actions for transactional writes of nodes that not use the ModelManager.
        /// </summary>
		virtual protected void FinishWriteTransaction(TransactionHandle transaction)
        {
            // Passes the node handles and the queued WriteValue list, in matching order, to the
            // batch Write overload.
            DataTransactionHandle dataTransaction = transaction as DataTransactionHandle;

            Write(
                transaction.Context,
                transaction,
                dataTransaction.NodeHandles,
                dataTransaction.GetList<WriteValue>());
        }

        /// <summary>
        /// Overriden to perfomm operation specific setup for service asynchronous service executions.
        /// </summary>
        virtual protected StatusCode? Write(RequestContext context, NodeAttributeHandle nodeHandle, string indexRange, DataValue value)
        {
            // In-memory handles carry the Node in UserData; without one, the node class is read
            // through the internal client with the default context, falling back to Unspecified.
            Node node = nodeHandle.UserData as Node;

            NodeClass nodeClass;

            if (node != null)
            {
                nodeClass = node.NodeClass;
            }
            else
            {
                nodeClass = Server.InternalClient.ReadAttribute<NodeClass>(Server.DefaultRequestContext, nodeHandle.NodeId, Attributes.NodeClass, NodeClass.Unspecified);
            }

            // An attribute that does not exist for the node's class is refused with
            // BadAttributeIdInvalid before any access check.
            if (Attributes.IsValid(nodeClass, nodeHandle.AttributeId))
            {
                // The default server context skips every access check below and goes straight to
                // the handle-type dispatch.
                if (!(context.IsDefaultServerContext))
                {
                    if (nodeHandle.AttributeId == Attributes.Value)
                    {
                        // AccessLevel bits 0x02 CurrentWrite, 0x40 TimestampWrite and 0x20
                        // StatusWrite are tested below. Nodes without a VariableNode object are read
                        // through the internal client with the default context, so the caller's
                        // permissions don't limit these lookups.
                        byte accessLevel = (node is VariableNode) ? (node as VariableNode).AccessLevel : Server.InternalClient.ReadAttribute<byte>(Server.DefaultRequestContext, nodeHandle.NodeId, Attributes.AccessLevel, (byte)0);

                        // check write access.
                        if ((accessLevel & 0x02) == 0)
                        {
                            // Without the CurrentWrite bit the node refuses writes of any kind,
                            // whatever the user's rights.
                            return StatusCodes.BadNotWritable;
                        }

                        // check if only full array writes are allowed
                        if (!String.IsNullOrEmpty(indexRange))
                        {
                            // AccessLevelEx is read only when a range is given, so whole-value
                            // writes never consult it; with bit 0x400 set, any ranged write is
                            // refused.
                            uint accessLevelEx = (node != null) ? (node as VariableNode).AccessLevelEx : Server.InternalClient.ReadAttribute<uint>(Server.DefaultRequestContext, nodeHandle.NodeId, Attributes.AccessLevelEx, 0u);

                            if ((accessLevelEx & 0x400) != 0)
                            {
                                return StatusCodes.BadWriteNotSupported;
                            }
                        }

                        // check user permissions.
                        StatusCode error;

                        // User rights are checked after the node's own access level, so a node
                        // that is not writable reports BadNotWritable to every user.
                        if (CannotPassNodeAccessChecks(context, nodeHandle, UserAccessMask.Write, out error))
                        {
                            return error;
                        }

                        // check timestamp write
                        if (value.SourceTimestamp != DateTime.MinValue || value.ServerTimestamp != DateTime.MinValue)
                        {
                            // If either timestamp is set while 0x40 is clear, the write is
                            // refused; with accessLevel 0x03 and a SourceTimestamp, the result is
                            // BadWriteNotSupported.
                            if ((accessLevel & 0x40) == 0)
                            {
                                return StatusCodes.BadWriteNotSupported;
                            }
                        }

                        // check status write
                        if (value.StatusCode != StatusCodes.Good)
                        {
                            // Any status other than Good, including Uncertain ones, needs the 0x20
                            // bit.
                            if ((accessLevel & 0x20) == 0)
                            {
                                return StatusCodes.BadWriteNotSupported;
                            }
                        }
                    }
                    else
                    {
                        // check write mask.
                        uint writeMask = (node != null) ? node.WriteMask : Server.InternalClient.ReadAttribute<uint>(Server.DefaultRequestContext, nodeHandle.NodeId, Attributes.WriteMask, 0u);

                        // Attributes.GetMask gives the WriteMask bit for this attribute; if that
                        // bit is clear the write is refused.
                        if ((writeMask & (uint)Attributes.GetMask(nodeHandle.AttributeId)) == 0)
                        {
                            return StatusCodes.BadNotWritable;
                        }

                        // Writing Historizing needs the ModifyRolePermissions right; every other
                        // non-Value attribute needs WriteMetadata.
                        UserAccessMask accessMask = (nodeHandle.AttributeId == Attributes.Historizing) ? UserAccessMask.ModifyRolePermissions : UserAccessMask.WriteMetadata;

                        // check user permissions.
                        StatusCode error;

                        if (CannotPassNodeAccessChecks(context, nodeHandle, accessMask, out error))
                        {
                            return error;
                        }
                    }
                }
				
				// In-memory and mapped handles return a status synchronously from their own write
				// paths.
				if (nodeHandle.Type == (uint)NodeHandleType.InMemory)
                {
                    return WriteInMemoryNode(context, nodeHandle, indexRange, value);
                }

                if (nodeHandle.Type == (uint)NodeHandleType.Mapped)
                {
                    return WriteMappedNode(context, nodeHandle, indexRange, value);
                }

				// Other handle types get null rather than a status, so this method leaves them
				// undecided.
				return null;

            }
            else
            {
                return StatusCodes.BadAttributeIdInvalid;
            }
        }

        /// <summary>
        /// Default batch write: for each entry of operationHandles it calls the transaction's
        /// WriteCompleteEventHandler with the node handle at the same index, BadNodeIdUnknown and
        /// false, so every operation is rejected unless this method is overridden.
        /// </summary>
        virtual protected void Write(
            RequestContext context, 
            TransactionHandle transaction, 
            IList<NodeAttributeOperationHandle> operationHandles, 
            IList<WriteValue> settings)
        {
            // The direct cast throws InvalidCastException if the transaction is not a
            // DataTransactionHandle.
            DataTransactionHandle dataTransaction = (DataTransactionHandle)transaction;

            for (int ii = 0; ii < operationHandles.Count; ii++)
            {
                ((WriteCompleteEventHandler)transaction.Callback)(dataTransaction.NodeHandles[ii], dataTransaction.CallbackData, StatusCodes.BadNodeIdUnknown, false);
            }
        }

        /// <summary>
        /// Checks whether the value matches the data type of the attribute.
        /// </summary>
        protected StatusCode CanWriteDataType(RequestContext context, NodeAttributeHandle nodeHandle, DataValue value)
        {
            // The Value attribute is checked against the variable's DataType and ValueRank from
            // its metadata; other attributes are checked against the fixed type and rank that
            // Attributes gives for the attribute id.
            if (nodeHandle.AttributeId == Attributes.Value)
            {
                BrowseHandle handle = nodeHandle.BrowseHandle;

                // A browse handle cached on the node handle is used if present; otherwise it is
                // looked up with the default context.
                if (handle == null && StatusCode.IsBad(GetBrowseHandle(Server.DefaultRequestContext, null, nodeHandle.NodeId, out handle)))
                {
                    return (StatusCodes.BadNodeIdUnknown);
                }

                // Only the DataType metadata is requested, read as a Variable.
                NodeMetadata metadata = GetNodeMetadata(Server.DefaultRequestContext, handle, NodeMetadataMask.DataType, NodeClass.Variable);

                if (metadata == null)
                {
                    return (StatusCodes.BadNodeIdUnknown);
                }

                // IsInstanceOfDataType returns null when the value does not fit the type and rank,
                // which is reported as BadTypeMismatch.
                if (TypeUtils.IsInstanceOfDataType(value.Value, metadata.DataTypeId, metadata.ValueRank, m_server.NamespaceUris, m_server.TypeManager) == null)
                {
                    return (StatusCodes.BadTypeMismatch);
                }
            }
            else
            {
                // Here the wrapped Variant is tested against the attribute's built-in type and
                // rank.
                if (TypeUtils.IsInstanceOfDataType(value.WrappedValue, Attributes.GetDataType(nodeHandle.AttributeId), Attributes.GetValueRank(nodeHandle.AttributeId), m_server.NamespaceUris, m_server.TypeManager) == null)
                {
                    return (StatusCodes.BadTypeMismatch);
                }
            }

            return StatusCodes.Good;
        }

        /// <summary>
        /// Reports data changes for the specified node.
        /// </summary>
        protected void ReportDataChanges(RequestContext context, NodeAttributeHandle nodeHandle)
        {
            // The item list is fetched under m_lock, then walked and called back after the lock is
            // released.
            List<DataMonitoredItem> monitoredItems = null;

            lock (m_lock)
            {
                // Items are keyed by node and attribute, so items on other attributes of the same
                // node are not notified.
                NodeAttributeId key = new NodeAttributeId(nodeHandle.NodeId, nodeHandle.AttributeId);

                if (!m_dataMonitoredItems.TryGetValue(key, out monitoredItems))
                {
                    monitoredItems = null;
                }
            }

            if (monitoredItems == null)
            {
                return;
            }

            // This first pass skips the Read entirely when every item is disabled.
            bool hasEnabledMonitoredItem = false;

            for (int ii = 0; ii < monitoredItems.Count; ii++)
            {
                if (monitoredItems[ii].MonitoringMode != MonitoringMode.Disabled)
                {
                    hasEnabledMonitoredItem = true;
                    break;
                }
            }

            if (!hasEnabledMonitoredItem)
            {
                return;
            }

            // One full read is shared by all items that have no range and no encoding; each
            // callback gets true as its last argument.
            DataValue value = Read(context, nodeHandle, null, null);

            for (int ii = 0; ii < monitoredItems.Count; ii++)
            {
                if (monitoredItems[ii].MonitoringMode != MonitoringMode.Disabled)
                {
                    if (String.IsNullOrEmpty(monitoredItems[ii].IndexRange) && QualifiedName.IsNull(monitoredItems[ii].DataEncoding))
                    {
                        monitoredItems[ii].Callback(context, monitoredItems[ii].ItemHandle, value, true);
                    }
                    else
                    {
                        // Each item with a range or encoding gets its own Read, so N such items
                        // cost N extra reads.
                        DataValue finalValue = Read(context, nodeHandle, monitoredItems[ii].IndexRange, monitoredItems[ii].DataEncoding);
                        monitoredItems[ii].Callback(context, monitoredItems[ii].ItemHandle, finalValue, true);
                    }

                }
            }
        }

        /// <summary>
        /// Writes an attribute of a node held in memory under m_lock, choosing the Value or
        /// non-Value path; only after a successful write, and once the lock is released, it
        /// notifies monitored items and then calls InMemoryNodeWriteCompleted.
        /// </summary>
        private StatusCode WriteInMemoryNode(
            RequestContext context, 
            NodeAttributeHandle nodeHandle, 
            string indexRange, 
            DataValue value)
        {
            // In-memory handles must carry a Node; anything else gives BadNodeIdUnknown.
            Node node = nodeHandle.UserData as Node;

            if (node == null)
            {
                return StatusCodes.BadNodeIdUnknown;
            }

            StatusCode error;

            // m_lock serializes all in-memory attribute updates in this manager.
            lock (m_lock)
            {
                if (nodeHandle.AttributeId == Attributes.Value)
                {
                    error = WriteValue(context, nodeHandle, value, indexRange);
                }
                else
                {
                    error = WriteNonValue(context, nodeHandle, nodeHandle.AttributeId, value, indexRange);
                }
            }

            if (StatusCode.IsGood(error))
            {
                ReportDataChanges(context, nodeHandle);
                // The completion hook runs only on success and after monitored items have been
                // sent the new value.
                InMemoryNodeWriteCompleted(context, nodeHandle, node);
            }

            return error;
        }

        /// <summary>
        /// Write any attribute to an node.
        /// </summary>
        private StatusCode WriteNonValue(
            RequestContext context,
            NodeAttributeHandle nodeHandle,
            uint attributeId,
            DataValue value,
            string indexRange)
        {
            Node node = nodeHandle.UserData as Node;

            // Index ranges are allowed only on the Value attribute.
            if (!String.IsNullOrEmpty(indexRange))
            {
                return StatusCodes.BadIndexRangeInvalid;
            }

            // The default server context may write an attribute even when the node's WriteMask
            // forbids it; any other context gets BadNotWritable.
            if (!Attributes.IsWriteable(attributeId, node.WriteMask))
            {
                if (!context.IsDefaultServerContext)
                {
                    return StatusCodes.BadNotWritable;
                }
            }

            // Non-Value attributes cannot carry a status or timestamps, so any non-Good status or
            // any timestamp refuses the write.
            if (value.StatusCode != StatusCodes.Good)
            {
                return StatusCodes.BadWriteNotSupported;
            }

            if (value.ServerTimestamp != DateTime.MinValue ||
                value.SourceTimestamp != DateTime.MinValue)
            {
                return StatusCodes.BadWriteNotSupported;
            }

            // The node stores the raw value for the attribute id and its status is returned.
            return node.Write(attributeId, value.Value);
        }

        /// <summary>
        /// Writes a value attribute to a node.
        /// </summary>
        private StatusCode WriteValue(
            RequestContext context,
            NodeAttributeHandle nodeHandle,
            DataValue value,
            string indexRange)
        {
            Node node = nodeHandle.UserData as Node;

            // Only variables and variable types have a Value here; any other node class gives
            // BadAttributeIdInvalid.
            VariableNode variable = node as VariableNode;
            VariableTypeNode variableType = null;

            if (variable == null)
            {
                variableType = node as VariableTypeNode;

                if (variableType == null)
                {
                    return StatusCodes.BadAttributeIdInvalid;
                }
            }

            // The type and rank to check come from whichever of the two node kinds this is.
            NodeId dataTypeId = (variable != null) ? variable.DataType : variableType.DataType;
            int valueRank = (variable != null) ? variable.ValueRank : variableType.ValueRank;

            // Variable types hold only a value, so a non-Good status or any timestamp is refused.
            if (variableType != null)
            {
                if (value.StatusCode != StatusCodes.Good)
                {
                    return StatusCodes.BadWriteNotSupported;
                }

                if (value.ServerTimestamp != DateTime.MinValue ||
                    value.SourceTimestamp != DateTime.MinValue)
                {
                    return StatusCodes.BadWriteNotSupported;
                }
            }

            // Variables accept a source timestamp and a status but never a server timestamp.
            if (variable != null)
            {
                if (value.ServerTimestamp != DateTime.MinValue)
                {
                    return StatusCodes.BadWriteNotSupported;
                }
            }

            // A bad status with a null value skips the type check, so a client can write just a
            // bad status.
            if (value.StatusCode.IsBad() && value.WrappedValue.IsNull)
            {
                // no value. null values are ok.
            }

            else if (TypeUtils.IsInstanceOfDataType(value.WrappedValue, dataTypeId, valueRank, m_server.NamespaceUris, m_server.TypeManager) == null)
            {
                // Otherwise the value must fit the node's DataType and ValueRank.
                return StatusCodes.BadTypeMismatch;
            }

            Variant newValue = value.WrappedValue;

            // A ranged write starts from the node's current value and patches only the selected
            // elements.
            if (!String.IsNullOrEmpty(indexRange))
            {
                if (variable != null)
                {
                    newValue = variable.Value;
                }
                else if (variableType != null)
                {
                    newValue = variableType.Value;
                }

                object modifiedValue = newValue.Value;
                TypeInfo typeInfo = newValue.TypeInfo;

                try
                {
                    NumericRange numericRange = NumericRange.Parse(indexRange);
                    // The current value is cloned so the stored array is untouched if UpdateRange
                    // fails partway.
                    modifiedValue = TypeUtils.Clone(modifiedValue);

                    // UpdateRange writes value.Value into the selected elements; range "1" on [10,
                    // 20, 30] with [99] gives [10, 99, 30].
                    StatusCode error = numericRange.UpdateRange(ref modifiedValue, value.Value);

                    if (StatusCode.IsBad(error))
                    {
                        return error;
                    }

                    // The patched value keeps the current value's TypeInfo.
                    newValue = new Variant(modifiedValue, typeInfo);
                }
                catch (Exception e)
                {
                    return new StatusCode(e);
                }
            }

            if (variable != null)
            {
                // Value and StatusCode are set together; Timestamp takes the client's source
                // timestamp, or the current UTC time if none was given.
                variable.Value = newValue;
                variable.StatusCode = value.StatusCode;

                if (value.SourceTimestamp != DateTime.MinValue)
                {
                    variable.Timestamp = value.SourceTimestamp;
                }
                else
                {
                    variable.Timestamp = DateTime.UtcNow;
                }
            }
            else if (variableType != null)
            {
                // Variable types store only the value, with no status or timestamp.
                variableType.Value = newValue;
            }

            return StatusCodes.Good;
        }

        /// <summary>
        /// Writes a node that is mapped to another data source in a synchronous way.
        /// </summary>
        /// <param name="context">The request context.</param>
        /// <param name="nodeHandle">The node handle.</param>
        /// <param name="indexRange">The index range.</param>
        /// <param name="value">The data value to write.</param>
        /// <returns>The status code of the write.</returns>
        private StatusCode WriteMappedNode(
            RequestContext context, 
            NodeAttributeHandle nodeHandle,
            string indexRange,
            DataValue value)
        {
            MappedNode mappedNode = nodeHandle.UserData as MappedNode;
            StatusCode error;

            if (mappedNode == null)
            {
                return StatusCodes.BadNodeIdUnknown;
            }

            // The type check runs before the lock is taken.
            error = CanWriteDataType(context, nodeHandle, value);

            if (StatusCode.IsBad(error))
            {
                return error;
            }

            // The same lock as ReadMappedNode makes the ranged read-modify-write one step for this
            // mapping.
            lock (mappedNode.Lock)
            {
                if (!String.IsNullOrEmpty(indexRange))
                {
                    // A bad mapping status leaves no current value to patch, so a ranged write
                    // fails, while a whole-value write still goes through.
                    if (StatusCode.IsBad(mappedNode.Mapping.StatusCode))
                    {
                        return StatusCodes.BadIndexRangeInvalid;
                    }

                    DataValue currentValue = mappedNode.Mapper.GetValue(context, mappedNode.Mapping);

                    object modifiedValue = currentValue.WrappedValue.Value;
                    TypeInfo typeInfo = currentValue.WrappedValue.TypeInfo;

                    try
                    {
                        // The clone keeps the mapper's current value intact if the patch fails.
                        modifiedValue = TypeUtils.Clone(modifiedValue);

                        NumericRange numericRange = NumericRange.Parse(indexRange);

                        error = numericRange.UpdateRange(ref modifiedValue, value.Value);

                        if (StatusCode.IsBad(error))
                        {
                            return error;
                        }
                    }
                    catch (Exception e)
                    {
                        return new StatusCode(e);
                    }

                    // The caller's DataValue is changed to carry the whole patched value.
                    value.WrappedValue = new Variant(modifiedValue, typeInfo);
                }

                try
                {
                    // Exceptions from SetValue become the returned status; on success the mapping
                    // takes the written status, so writing a bad status makes later reads return
                    // it without calling the mapper.
                    mappedNode.Mapper.SetValue(context, mappedNode.Mapping, value);

                    mappedNode.Mapping.StatusCode = value.StatusCode;

                    error = StatusCodes.Good;
                }
                catch (Exception e)
                {
                    error = new StatusCode(e);
                }
            }

            if (StatusCode.IsGood(error))
            {
                // Notifications run after the mapping lock is released.
                ReportDataChanges(context, nodeHandle);
            }

            return error;
        }

        /// <summary>
        /// Checks access, type and range syntax synchronously and returns a status only for those
        /// failures; after that it returns null and posts the store to the interceptor's
        /// SynchronizationContext, which reports the outcome through the transaction's
        /// WriteCompleteEventHandler with true.
        /// </summary>
        private StatusCode? WriteInternalPushNode(
            TransactionHandle transaction,
            RequestContext context,
            NodeAttributeOperationHandle handle,
            string indexRange,
            DataValue value)
        {
            NodeAttributeHandle nodeHandle = handle.NodeHandle;
            NodeAttributeId nodeAttributeId = new NodeAttributeId(nodeHandle.NodeId, nodeHandle.AttributeId);

            // A missing entry and a null interceptor both give BadNodeIdUnknown.
            if (!m_modelWriteInterceptor.TryGetValue(nodeAttributeId, out ModelWriteInterceptor interceptor) || interceptor == null)
            {
                return StatusCodes.BadNodeIdUnknown;
            }

            StatusCode error;

            if (CannotPassNodeAccessChecks(context, nodeHandle, UserAccessMask.Write, out error))
            {
                return error;
            }

            error = CanWriteDataType(context, nodeHandle, value);

            if (StatusCode.IsBad(error))
            {
                return error;
            }

            NumericRange? range = null;

            // The range is parsed before posting, so malformed text fails synchronously rather
            // than in the posted callback.
            if (!string.IsNullOrEmpty(indexRange))
            {
                try
                {
                    range = NumericRange.Parse(indexRange);
                }
                catch (Exception e)
                {
                    return new StatusCode(e);
                }
            }

            // The callback captures value, range and interceptor and runs whenever the context
            // dispatches it.
            interceptor.SynchronizationContext.Post(o =>
            {
                StatusCode result = StatusCodes.Good;

                try
                {
                    if (range != null)
                    {
                        NumericRange r = range.Value;
                        // The patch starts from the descriptor's value at the time the callback
                        // runs, not when the write was requested.
                        DataValue dv = interceptor.Descriptor.Value;
                        object x = dv.WrappedValue.Value;
                        TypeInfo type = dv.WrappedValue.TypeInfo;

                        x = TypeUtils.Clone(x);
                        result = r.UpdateRange(ref x, value.Value);

                        // On a bad result the descriptor keeps its old value, and the bad status
                        // is still reported.
                        if (!StatusCode.IsBad(result))
                        {
                            value.WrappedValue = new Variant(x, type);
                            interceptor.Descriptor.Value = value;
                        }
                    }
                    else
                    {
                        interceptor.Descriptor.Value = value;
                    }
                }
                catch (Exception exception)
                {
                    // The inner exception, when present, supplies the status that the callback
                    // reports.
                    result = new StatusCode(exception.InnerException ?? exception);
                }

                ((WriteCompleteEventHandler)transaction.Callback)(handle, transaction.CallbackData, result, true);
            }, null);

            return null;
        }

        /// <summary>
        /// Overide to implement commit actions for transactional create request of data monitored items that not use the ModelManager.
        /// </summary>
        virtual protected void FinishStartDataMonitoringTransaction(TransactionHandle transaction)
        {
            // Passes the node handles and the parallel lists of item ids, create requests and
            // callbacks to the batch StartDataMonitoring overload.
            DataTransactionHandle dataTransaction = transaction as DataTransactionHandle;

            StartDataMonitoring(
                transaction.Context,
                transaction,
                dataTransaction.NodeHandles,
                dataTransaction.GetList<uint>(),
                dataTransaction.GetList<MonitoredItemCreateRequest>(),
                dataTransaction.GetList<DataChangeEventHandler>());
        }

        /// <summary>
        /// Overriden to perfomm operation specific setup for service asynchronous service executions.
        /// </summary>
        virtual protected DataMonitoringResult StartDataMonitoring(
            RequestContext context,
            MonitoredItemHandle itemHandle,
            MonitoredItemCreateRequest settings,
            DataChangeEventHandler callback)
        {
            NodeAttributeHandle nodeHandle = itemHandle.NodeHandle;

            // Server-level validation runs first, and a bad result is returned as is.
            DataMonitoringResult result = Server.ValidateDataMonitoringRequest(
                context,
                nodeHandle,
                settings.ItemToMonitor,
                settings.RequestedParameters,
                null);

            if (StatusCode.IsBad(result.StatusCode))
            {
                return result;
            }

            // InMemory and Internal handles go to StartDataMonitoringInMemoryNode; Mapped and
            // Model handles go to StartDataMonitoringSampledNode.
            if (nodeHandle.Type == (uint)NodeHandleType.InMemory ||
                nodeHandle.Type == (uint)NodeHandleType.Internal)
            {
                return StartDataMonitoringInMemoryNode(context, itemHandle, settings, callback, result);
            }

            if (nodeHandle.Type == (uint)NodeHandleType.Mapped ||
                nodeHandle.Type == (uint)NodeHandleType.Model)
            {
                return StartDataMonitoringSampledNode(context, itemHandle, settings, callback, result);
            }

            // Other handle types get null rather than a result.
            return null;
        }

        /// <summary>
        /// Default batch start: for each node handle it calls the transaction's
        /// StartDataMonitoringCompleteEventHandler with a new MonitoredItemHandle built from that
        /// handle and the item id at the same index, BadNodeIdUnknown and false.
        /// </summary>
        virtual protected void StartDataMonitoring(
            RequestContext context,
            TransactionHandle transaction,
            IList<NodeAttributeOperationHandle> operationHandles,
            IList<uint> monitoredItemIds,
            IList<MonitoredItemCreateRequest> settings,
            IList<DataChangeEventHandler> callback)
        {
            // The direct cast throws InvalidCastException if the transaction is not a
            // DataTransactionHandle.
            DataTransactionHandle dataTransaction = (DataTransactionHandle)transaction;

            for (int ii = 0; ii < dataTransaction.NodeHandles.Count; ii++)
            {
                ((StartDataMonitoringCompleteEventHandler)transaction.Callback)(
                    dataTransaction.NodeHandles[ii],
                    dataTransaction.CallbackData,
                    new MonitoredItemHandle(dataTransaction.NodeHandles[ii].NodeHandle, monitoredItemIds[ii]), 
                    new DataMonitoringResult() { StatusCode = StatusCodes.BadNodeIdUnknown },
                    false);
            }
        }

        /// <summary>
        /// Called when a monitored item for a node in the data source is created.
        /// </summary>
        /// <param name="context">The request context.</param>
        /// <param name="itemHandle">The monitored item handle.</param>
        /// <param name="request">The monitoring request.</param>
        /// <param name="callback">The callback to use when a data change event occurs.</param>
        /// <param name="result">The monitoring result.</param>
        /// <returns>The result of the monitoring request.</returns>
        protected DataMonitoringResult StartDataMonitoringInMemoryNode(
            RequestContext context,
            MonitoredItemHandle itemHandle,
            MonitoredItemCreateRequest request,
            DataChangeEventHandler callback,
            DataMonitoringResult result)
        {
            NodeAttributeHandle nodeHandle = itemHandle.NodeHandle;

            // Only the Value attribute of a VariableNode clamps the sampling interval.
            if (nodeHandle.AttributeId == Attributes.Value)
            {
                VariableNode variable = nodeHandle.UserData as VariableNode;

                if (variable != null)
                {
                    double minimumSamplingInterval = variable.MinimumSamplingInterval;

                    if (minimumSamplingInterval > 0)
                    {
                        // The interval is raised to the node's minimum: 100 requested with a 500
                        // minimum becomes 500, while 1000 stays 1000; a minimum of zero or less
                        // leaves the request alone.
                        double samplingInterval = Math.Max(request.RequestedParameters.SamplingInterval, minimumSamplingInterval);

                        // The request is changed in place, so CreateDataMonitoredItem sees the
                        // revised interval.
                        request.RequestedParameters.SamplingInterval = samplingInterval;
                        result.RevisedSamplingInterval = samplingInterval;
                    }
                }
            }

            // The item is created first, then the initial value is read with the item's own range
            // and encoding.
            DataMonitoredItem monitoredItem = CreateDataMonitoredItem(context, itemHandle, request, callback);
            DataValue value = Read(context, itemHandle.NodeHandle, request.ItemToMonitor.IndexRange, request.ItemToMonitor.DataEncoding);

            // The initial value goes to the callback with false as its last argument, while
            // ReportDataChanges passes true.
            if (value != null)
            {
                try
                {
                    callback(context, monitoredItem.ItemHandle, value, false);
                }
                catch(Exception e)
                {
                    // An exception from the callback is only logged; the result is still returned.
                    TraceBase<TraceServerInternalModuleInfo>.Error(e, "Unexpected error reporting initial value.");
                }
            }

            return result;
        }
        #endregion
    }
}
