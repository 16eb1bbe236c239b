/*
 * Writes the fields of received data set messages into configured target variables and serves the
 * add and remove target variable method calls. GetSink builds a Sink from the current targets, the
 * field metadata and a writer obtained for the given roles. The Sink matches each message field to
 * metadata by position, then to a target by DataSetFieldId, and writes one batch per call. Each
 * batch result is passed back through OnWriteValues, which sets HasWriteError via the
 * synchronization context. OnStart caches access levels that later trim timestamps and statuses,
 * and OnStop and OnError write substitute values chosen by each target's override handling.
 */
#region Using Directives

using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using NormeTra.UaBase;

#endregion Using Directives

namespace NormeTra.UaServer
{
    #region TargetVariablesModel Class

    /// <summary>
    /// Representing a specific type in the model
    /// </summary>
    [UaTypeDefinition(NodeId = 15111U, NamespaceUri = "http://opcfoundation.org/UA/")]
    public class TargetVariablesModel : SubscribedDataSetModel, IMethodDispatcher
    {
        #region Generated Code

        #region Private Members

        /// <summary>
        /// Set when the model is constructed; OnWriteValues posts the HasWriteError assignment
        /// through it rather than setting the property on the thread that reported the write
        /// results.
        /// </summary>
        private readonly SynchronizationContextPoster m_synchronizationContext;

        /// <summary>
        /// Asked for a new variable writer on every GetSink call, scoped to the roles passed there.
        /// </summary>
        private readonly IPubSubVariableService m_variableService;

        /// <summary>
        /// The order of its Fields list decides which field a message index refers to. Update
        /// replaces the reference, but a sink already built keeps the instance it was handed.
        /// </summary>
        private DataSetMetaDataType m_metaData;

        #endregion Private Members

        #region Internal Constructors

        /// <summary>
        /// ToArray gives the model its own array, so later changes to the configuration's
        /// collection do not reach it, though the elements are shared. A null collection becomes an
        /// empty array, so sinks built from this model can enumerate it without a null check.
        /// </summary>
        internal TargetVariablesModel(
            IPubSubVariableService variableSerive,
            TargetVariablesDataType configuration,
            DataSetMetaDataType metaData)
            : base(configuration)
        {
            m_synchronizationContext = SynchronizationContextPoster.Create();
            m_variableService = variableSerive;
            m_metaData = metaData;

            TargetVariables = configuration.TargetVariables?.ToArray() ?? Array.Empty<FieldTargetDataType>();
        }

        #endregion Internal Constructors

        #region Internal Methods

        /// <summary>
        /// Only the target list is carried into the returned configuration.
        /// </summary>
        internal override SubscribedDataSetDataType ToDataType()
        {
            return new TargetVariablesDataType
            {
                TargetVariables = (FieldTargetDataTypeCollection)TargetVariables
            };
        }

        /// <summary>
        /// Each call builds a new sink around the TargetVariables array and metadata current at
        /// that moment. Update assigns a new array rather than editing the old one, so existing
        /// sinks keep writing to the targets they started with.
        /// </summary>
        internal override IDataSetMessageSink GetSink(NodeId[] roles)
        {
            var writer = m_variableService.GetVariableWriter(roles);
            return new Sink(this, TargetVariables, m_metaData, writer);
        }

        /// <summary>
        /// Accepts only a TargetVariablesDataType configuration. Any other kind returns
        /// BadRequestNotAllowed and leaves the metadata and targets untouched. A null target list
        /// is stored as an empty array, as in the internal constructor.
        /// </summary>
        internal override StatusCode Update(
            SubscribedDataSetDataType configuration,
            DataSetMetaDataType dataSetMetaData)
        {
            if (configuration == null) throw new ArgumentNullException(nameof(configuration));
            if (dataSetMetaData == null) throw new ArgumentNullException(nameof(dataSetMetaData));

            if (configuration is TargetVariablesDataType targetVariablesDataType)
            {
                m_metaData = dataSetMetaData;
                TargetVariables = targetVariablesDataType.TargetVariables?.ToArray() ??
                                  Array.Empty<FieldTargetDataType>();
                return base.Update(configuration, dataSetMetaData);
            }

            return StatusCodes.BadRequestNotAllowed;
        }

        #endregion Internal Methods

        #region Private Methods

        /// <summary>
        /// The list is reduced to one flag on the calling thread, and only the assignment is
        /// posted. An empty list gives false, so any write batch that reports no bad result clears
        /// an earlier error.
        /// </summary>
        private void OnWriteValues(List<StatusCode> results)
        {
            var hasError = results.Any(r => r.IsBad());

            m_synchronizationContext.Post(() =>
            {
                HasWriteError = hasError;
            });
        }

        #endregion Private Methods

        #endregion Generated Code

        #region TargetVariablesModel Members

        /// <summary>
        /// Initializes a new instance of the <see cref="TargetVariablesModel"/> class.
        /// </summary>
        public TargetVariablesModel()
            : this(null)
        {
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="TargetVariablesModel"/> class.
        /// </summary>
        /// <param name="template">The template used as source for the node attributes.</param>
        /// <param name="dummy">A dummy argument to distinguish between this constructor and the constructor used by generated instance declarations.</param>
        public TargetVariablesModel(
            TargetVariablesModel template,
            DummyArgument dummy = null)
            : base(template, null)
        {
            // Array Clone is shallow, so the copy shares its FieldTargetDataType elements with the
            // template. A null template array stays null here, unlike the internal constructor,
            // which substitutes an empty array.
            if (template != null)
            {
                TargetVariables = (template.TargetVariables == null) ? null : template.TargetVariables.Clone() as FieldTargetDataType[];
            }
        }

        #region PubSub.NET NodeSet 'TargetVariables' declaration property

        /// <summary>
        /// Gets or sets the TargetVariables.
        /// </summary>
        [UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
        public FieldTargetDataType[] TargetVariables
        {
            get
            {
                return m_TargetVariables;
            }

            set
            {
                // Assigning replaces the whole array reference; sinks created earlier keep the
                // array they were given.
                SetField(ref m_TargetVariables, value, nameof(TargetVariables));
            }
        }

        private FieldTargetDataType[] m_TargetVariables;
        #endregion

        #region IMethodDispatcher Members

        /// <summary>
        /// Called when a client calls a method associated with an instance of the object type.
        /// </summary>
        public virtual CallMethodEventHandler GetMethodDispatcher(
            RequestContext context,
            NodeId objectId,
            NodeId methodId)
        {
            // The same handler is returned whatever objectId and methodId are; the choice of
            // method happens inside DispatchMethod, by MethodDeclarationId.
            return DispatchMethod;
        }

        /// <summary>
        /// Called when a client calls a method associated with an instance of the object type.
        /// </summary>
        public virtual CallAsyncMethodEventHandler GetAsyncMethodDispatcher(
            RequestContext context,
            NodeId objectId,
            NodeId methodId)
        {
            // As with the synchronous dispatcher, selection is deferred to DispatchMethodAsync.
            return DispatchMethodAsync;
        }

        /// <summary>
        /// Called when a client calls a method associated with an instance of the object type.
        /// </summary>
        public virtual StatusCode DispatchMethod(
            RequestContext context,
            MethodHandle methodHandle,
            IList<Variant> inputArguments,
            List<StatusCode> inputArgumentResults,
            List<Variant> outputArguments)
        {
            // An explicitly assigned TargetVariablesMethods takes precedence; otherwise this
            // instance is used if a subclass implements the interface. With neither, the call ends
            // with BadUserAccessDenied, whereas the async path reports BadNotImplemented for the
            // same situation.
            var implementation = TargetVariablesMethods ?? (this as ITargetVariablesMethods);

            if (implementation == null)
            {
                return StatusCodes.BadUserAccessDenied;
            }

            // Inputs are read by position: index 0 is the configuration version and index 1 the
            // targets to add, so the input list must hold at least two entries. The per-target
            // results go to output index 0 only when the overall result is good; otherwise the
            // outputs are left as received.
            if (methodHandle.MethodDeclarationId == MethodIds.TargetVariablesType_AddTargetVariables)
            {
                var result = implementation.AddTargetVariables(
                    context,
                    this,
                    inputArguments[0].GetValue(new ConfigurationVersionDataType()),
                    inputArguments[1].GetValue(default(FieldTargetDataType[])),
                    out StatusCode[] _addResults);

                if (result.IsGood())
                {
                    outputArguments[0] = new Variant(_addResults);
                }

                return result;
            }

            // Same layout as the add call, except that input index 1 is converted to an array of
            // UInt32 values.
            if (methodHandle.MethodDeclarationId == MethodIds.TargetVariablesType_RemoveTargetVariables)
            {
                var result = implementation.RemoveTargetVariables(
                    context,
                    this,
                    inputArguments[0].GetValue(new ConfigurationVersionDataType()),
                    inputArguments[1].ToUInt32Array(),
                    out StatusCode[] _removeResults);

                if (result.IsGood())
                {
                    outputArguments[0] = new Variant(_removeResults);
                }

                return result;
            }

            // Any other method declaration reaching this dispatcher is rejected.
            // inputArgumentResults is never filled on any path.
            return StatusCodes.BadMethodInvalid;
        }

        /// <summary>
        /// Called when a client calls an async method associated with an instance of the object type.
        /// </summary>
        public virtual async Task<CallMethodResult> DispatchMethodAsync(RequestContext context, MethodHandle methodHandle, IList<Variant> inputArguments)
        {
            // Resolution mirrors the synchronous path but uses the async interface. The
            // input-result and output collections are new for each call, and InputArgumentResults
            // is always returned empty.
            var implementation = TargetVariablesAsyncMethods ?? (this as ITargetVariablesAsyncMethods);

            var inputArgumentResults = new StatusCodeCollection();
            var outputArguments = new VariantCollection();

            StatusCode callResult;

            if (implementation == null)
            {
                callResult = StatusCodes.BadNotImplemented;
            }
            else if (methodHandle.MethodDeclarationId == MethodIds.TargetVariablesType_AddTargetVariables)
            {
                // The request's cancellation token is passed to the implementation.
                // ConfigureAwait(false) lets the continuation run without returning to a captured
                // context.
                var result = await implementation.AddTargetVariablesAsync(
                    context,
                    this,
                    inputArguments[0].GetValue(new ConfigurationVersionDataType()),
                    inputArguments[1].GetValue(default(FieldTargetDataType[])),
                    context.CancellationToken).ConfigureAwait(false);

                // Output arguments are added only for a good status, so a failed call returns an
                // empty OutputArguments collection.
                callResult = result.StatusCode;

                if (callResult.IsGood())
                {
                    outputArguments.Add(new Variant(result.AddResults));
                }
            }
            else if (methodHandle.MethodDeclarationId == MethodIds.TargetVariablesType_RemoveTargetVariables)
            {
                var result = await implementation.RemoveTargetVariablesAsync(
                    context,
                    this,
                    inputArguments[0].GetValue(new ConfigurationVersionDataType()),
                    inputArguments[1].ToUInt32Array(),
                    context.CancellationToken).ConfigureAwait(false);

                callResult = result.StatusCode;

                if (callResult.IsGood())
                {
                    outputArguments.Add(new Variant(result.RemoveResults));
                }
            }
            else
            {
                callResult = StatusCodes.BadMethodInvalid;
            }

            return new CallMethodResult
            {
                StatusCode = callResult,
                InputArgumentResults = inputArgumentResults,
                OutputArguments = outputArguments,
            };
        }

        /// <summary>
        /// Gets or sets the implementation for the synchronous methods.
        /// </summary>
        public ITargetVariablesMethods TargetVariablesMethods
        {
            get;
            set;
        }

        /// <summary>
        /// Gets or sets the implementation for the asynchronous methods.
        /// </summary>
        public ITargetVariablesAsyncMethods TargetVariablesAsyncMethods
        {
            get;
            set;
        }
        #endregion

        #region Sink Class

        /// <summary>
        /// Receives data set messages for one reader and writes them to the targets fixed at its
        /// creation. It also remembers last usable values and the access levels read in OnStart.
        /// </summary>
        private class Sink : IDataSetMessageSink
        {
            #region Private Members

            private readonly TargetVariablesModel m_model;

            /// <summary>
            /// Kept in configured order, because OnStart pairs this array index by index with the
            /// access levels returned for it.
            /// </summary>
            private readonly FieldTargetDataType[] m_targetVariables;

            private readonly DataSetMetaDataType m_metaData;

            private readonly IPubSubVariableWriter m_variableWriter;

            /// <summary>
            /// Lookup from DataSetFieldId to target, used for incoming fields. If two targets share
            /// a DataSetFieldId, the later one wins here, yet OnNoMessage still writes both,
            /// because it walks m_targetVariables.
            /// </summary>
            private readonly Dictionary<Guid, FieldTargetDataType> m_targets;

            /// <summary>
            /// The last non-bad mapped value per field, stored only for LastUsableValue targets. It
            /// is never cleared, so it survives an OnStop followed by OnStart on the same sink.
            /// </summary>
            private readonly Dictionary<Guid, DataValue> m_lastValue = new Dictionary<Guid, DataValue>();

            // cache the access levels to avoid calling ReadAccessLevel in OnNext.
            private readonly Dictionary<Guid, AccessLevelExType> m_accessLevels = new Dictionary<Guid, AccessLevelExType>();

            #endregion Private Members

            #region Constructors

            public Sink(
                TargetVariablesModel model,
                FieldTargetDataType[] targetVariables,
                DataSetMetaDataType metaData,
                IPubSubVariableWriter variableWriter)
            {
                m_model = model;
                m_targetVariables = targetVariables;
                m_metaData = metaData;
                m_variableWriter = variableWriter;

                var targets = new Dictionary<Guid, FieldTargetDataType>();

                // The constructor needs a non-null array; the internal model constructor and
                // Update always supply one.
                foreach (var target in targetVariables)
                {
                    targets[target.DataSetFieldId] = target;
                }

                m_targets = targets;
            }

            #endregion Constructors

            #region IDataSetMessageSink Methods

            /// <summary>
            /// The sink owns no resources; the writer belongs to the variable service.
            /// </summary>
            public void Dispose()
            {
            }

            /// <summary>
            /// One dictionary, keyed by node and attribute, spans the whole batch, so a later
            /// message overwrites an earlier one for the same target. For example, two key frames
            /// both carrying field A lead to a single write of the second value. Messages that are
            /// neither delta nor key frames are ignored, and an empty batch still writes an empty
            /// list, which clears HasWriteError.
            /// </summary>
            public void OnNext(IList<DataSetMessage> messages)
            {
                var valuesToWrite = new Dictionary<NodeAttributeId, WriteValue>();

                foreach (var message in messages)
                {
                    switch (message)
                    {
                        case DataSetMessage.DataDeltaFrame deltaFrame:
                            {
                                OnNext(deltaFrame, valuesToWrite);
                                break;
                            }

                        case DataSetMessage.DataKeyFrame keyFrame:
                            {
                                OnNext(keyFrame, valuesToWrite);
                                break;
                            }
                    }
                }

                WriteValues(valuesToWrite.Values.ToList());
            }

            private void OnNext(
                DataSetMessage.DataKeyFrame keyFrame,
                Dictionary<NodeAttributeId, WriteValue> valuesToWrite)
            {
                // A field at position ii is paired with the metadata field at the same position.
                // With five message fields and three metadata fields, fields 3 and 4 get a null
                // from ElementAtOrDefault and are skipped.
                for (var ii = 0; ii < keyFrame.DataSetFields.Length; ii++)
                {
                    var metaData = m_metaData.Fields.ElementAtOrDefault(ii);
                    var value = keyFrame.DataSetFields[ii];

                    if (metaData == null)
                    {
                        continue;
                    }

                    AddWriteValue(valuesToWrite, metaData, value);
                }
            }

            private void OnNext(
                DataSetMessage.DataDeltaFrame deltaFrame,
                Dictionary<NodeAttributeId, WriteValue> valuesToWrite)
            {
                // Each key is a position into the metadata fields; a key outside that range gets
                // null metadata and the value is dropped.
                foreach (var kvp in deltaFrame.DeltaFrameFields)
                {
                    var index = kvp.Key;
                    var value = kvp.Value;

                    var metaData = m_metaData.Fields.ElementAtOrDefault(index);

                    if (metaData == null)
                    {
                        continue;
                    }

                    AddWriteValue(valuesToWrite, metaData, value);
                }
            }

            /// <summary>
            /// Access levels for all targets are read in one call, and the result is assumed to
            /// match targetNodeIds in count and order. The cache is cleared first so a restart sees
            /// fresh levels. Targets reporting None get no entry, so their later values are written
            /// without timestamp or status trimming.
            /// </summary>
            public void OnStart()
            {
                var targetNodeIds = m_targetVariables.Select(tv => tv.TargetNodeId).ToList();
                var accessLevels = m_variableWriter.ReadAccessLevel(targetNodeIds);

                m_accessLevels.Clear();

                for (var ii = 0; ii < targetNodeIds.Count; ii++)
                {
                    var target = m_targetVariables[ii];
                    var accessLevel = accessLevels[ii];

                    if (accessLevel != AccessLevelExType.None)
                    {
                        m_accessLevels[target.DataSetFieldId] = accessLevel;
                    }
                }
            }

            /// <summary>
            /// A normal stop passes false, so Disabled targets receive BadOutOfService.
            /// </summary>
            public void OnStop()
            {
                OnNoMessage(false);
            }

            /// <summary>
            /// The received error code is not used; only the error flag reaches OnNoMessage, and
            /// Disabled targets receive BadNoCommunication.
            /// </summary>
            public void OnError(StatusCode error)
            {
                OnNoMessage(true);
            }

            /// <summary>
            /// Builds a substitute value for every configured target, whether or not any message
            /// field ever reached it, and writes them in one batch.
            /// </summary>
            internal void OnNoMessage(bool error)
            {
                var valuesToWrite = new Dictionary<NodeAttributeId, WriteValue>();

                foreach (var target in m_targetVariables)
                {
                    var id = new NodeAttributeId(target.TargetNodeId, target.AttributeId);
                    DataValue nextValue;

                    switch (target.OverrideValueHandling)
                    {
                        // The configured override is written with GoodLocalOverride and no source
                        // timestamp.
                        case OverrideValueHandling.OverrideValue:
                            {
                                nextValue = new DataValue
                                {
                                    WrappedValue = target.OverrideValue,
                                    StatusCode = StatusCodes.GoodLocalOverride
                                };
                                break;
                            }

                        // A remembered value is reused with its source timestamp and an Uncertain
                        // status. Without one, the default value for the metadata's data type and
                        // value rank is used. If no metadata field carries this DataSetFieldId
                        // either, the value holds only the status.
                        case OverrideValueHandling.LastUsableValue:
                            {
                                if (m_lastValue.TryGetValue(target.DataSetFieldId, out var lastValue))
                                {
                                    nextValue = new DataValue
                                    {
                                        WrappedValue = lastValue.WrappedValue,
                                        StatusCode = StatusCodes.UncertainLastUsableValue,
                                        SourceTimestamp = lastValue.SourceTimestamp,
                                        SourcePicoseconds = lastValue.SourcePicoseconds
                                    };
                                }
                                else
                                {
                                    var metaData = m_metaData.Fields.FirstOrDefault(f => f.DataSetFieldId == target.DataSetFieldId);

                                    if (metaData != null)
                                    {
                                        nextValue = new DataValue
                                        {
                                            WrappedValue = TypeUtils.GetDefaultValue(metaData.DataType, metaData.ValueRank),
                                            StatusCode = StatusCodes.UncertainLastUsableValue
                                        };
                                    }
                                    else
                                    {
                                        nextValue = new DataValue
                                        {
                                            StatusCode = StatusCodes.UncertainLastUsableValue
                                        };
                                    }
                                }

                                break;
                            }

                        // Disabled or any unknown handling writes no value, only a bad status that
                        // tells a stop apart from an error.
                        case OverrideValueHandling.Disabled:
                        default:
                            {
                                nextValue = error
                                    ? new DataValue { StatusCode = StatusCodes.BadNoCommunication }
                                    : new DataValue { StatusCode = StatusCodes.BadOutOfService };

                                break;
                            }
                    }

                    // update value according to access level
                    if (m_accessLevels.TryGetValue(target.DataSetFieldId, out var accessLevel))
                    {
                        // clear timestamps if no timestamp writable
                        if ((accessLevel & AccessLevelExType.TimestampWrite) == default)
                        {
                            // Assigning default clears the timestamp and picoseconds, so a
                            // LastUsableValue target without TimestampWrite loses the remembered
                            // source time.
                            nextValue.SourceTimestamp = default;
                            nextValue.SourcePicoseconds = 0;
                        }
                        // clear status code if not writable
                        if ((accessLevel & AccessLevelExType.StatusWrite) == default &&
                            target.OverrideValueHandling != OverrideValueHandling.Disabled)
                        {
                            // Disabled targets keep their bad status even when StatusWrite is
                            // missing. For example, an OverrideValue target without StatusWrite is
                            // written with Good instead of GoodLocalOverride, while a Disabled one
                            // still gets BadOutOfService.
                            nextValue.StatusCode = StatusCodes.Good;
                        }
                    }

                    // The key is node plus attribute, so two targets writing the same attribute of
                    // the same node collapse into one write, and the later target wins.
                    valuesToWrite[id] = new WriteValue
                    {
                        Value = nextValue,
                        IndexRange = target.WriteIndexRange,
                        AttributeId = target.AttributeId,
                        NodeId = target.TargetNodeId
                    };
                }

                WriteValues(valuesToWrite.Values.ToList());
            }
            #endregion

            #region Private Methods

            /// <summary>
            /// Fields whose DataSetFieldId has no configured target are skipped. The write uses the
            /// target's WriteIndexRange, while ReceiverIndexRange is applied to the value during
            /// mapping.
            /// </summary>
            private void AddWriteValue(
                Dictionary<NodeAttributeId, WriteValue> valuesToWrite,
                FieldMetaData fieldMetaData,
                DataValue fieldValue)
            {
                if (m_targets.TryGetValue(fieldMetaData.DataSetFieldId, out var target))
                {
                    var id = new NodeAttributeId(target.TargetNodeId, target.AttributeId);
                    valuesToWrite[id] = new WriteValue
                    {
                        Value = MapMessageValueToTargetValue(fieldValue, target, fieldMetaData),
                        IndexRange = target.WriteIndexRange,
                        AttributeId = target.AttributeId,
                        NodeId = target.TargetNodeId,
                    };
                }
            }

            private DataValue MapMessageValueToTargetValue(
                DataValue value,
                FieldTargetDataType target,
                FieldMetaData fieldMetaData)
            {
                // Timestamps come from the message. sourceUpdatable stays true when no access
                // level is cached, which is the case before OnStart or when the level read as
                // None, so such statuses pass through unchanged.
                var sourceTimestamp = value.SourceTimestamp;
                var sourcePicoseconds = value.SourcePicoseconds;
                bool sourceUpdatable = true;

                if (m_accessLevels.TryGetValue(fieldMetaData.DataSetFieldId, out var accessLevel))
                {
                    // clear timestamps if no timestamp writable
                    if ((accessLevel & AccessLevelExType.TimestampWrite) == default)
                    {
                        sourceTimestamp = default;
                        sourcePicoseconds = default;
                    }

                    sourceUpdatable = (accessLevel & AccessLevelExType.StatusWrite) != default;
                }

                // Good and Uncertain values take this path; only Bad statuses fall through to the
                // override handling below.
                if (!value.StatusCode.IsBad())
                {
                    var wrappedValue = value.WrappedValue;

                    // apply receiver index range
                    if (!string.IsNullOrEmpty(target.ReceiverIndexRange))
                    {
                        // The receiver range cuts the incoming value before writing. If ApplyRange
                        // does not return a good status, the unmodified value is written instead.
                        var indexRange = NumericRange.Parse(target.ReceiverIndexRange);
                        object data = wrappedValue.Value;
                        if (indexRange.ApplyRange(ref data).IsGood())
                        {
                            wrappedValue = new Variant(data, (TypeInfo)null);
                        }
                    }
                    // clear status code if not writable
                    var statusCode = (!sourceUpdatable && target.OverrideValueHandling != OverrideValueHandling.Disabled) ? StatusCodes.Good : value.StatusCode;

                    var nextValue = new DataValue
                    {
                        WrappedValue = wrappedValue,
                        StatusCode = statusCode,
                        SourceTimestamp = sourceTimestamp,
                        SourcePicoseconds = sourcePicoseconds
                    };

                    // The stored value is the one already mapped, with its range applied and
                    // timestamps cleared, so later reuse writes the same trimmed data.
                    if (target.OverrideValueHandling == OverrideValueHandling.LastUsableValue)
                    {
                        m_lastValue[target.DataSetFieldId] = nextValue;
                    }

                    return nextValue;
                }

                // Bad values reach here. Status trimming uses sourceUpdatable, while the
                // timestamps kept are those left after the TimestampWrite check above.
                switch (target.OverrideValueHandling)
                {
                    case OverrideValueHandling.OverrideValue:
                        {
                            return new DataValue
                            {
                                WrappedValue = target.OverrideValue,
                                StatusCode = sourceUpdatable ? StatusCodes.GoodLocalOverride : StatusCodes.Good,
                                SourceTimestamp = sourceTimestamp,
                                SourcePicoseconds = sourcePicoseconds
                            };
                        }

                    case OverrideValueHandling.LastUsableValue:
                        {
                            if (m_lastValue.TryGetValue(
                                target.DataSetFieldId,
                                out var lastValue))
                            {
                                // The timestamps come from the stored value, which was already
                                // trimmed when it was stored if the access level lacked
                                // TimestampWrite.
                                return new DataValue
                                {
                                    WrappedValue = lastValue.WrappedValue,
                                    StatusCode = sourceUpdatable ? StatusCodes.UncertainLastUsableValue : StatusCodes.Good,
                                    SourceTimestamp = lastValue.SourceTimestamp,
                                    SourcePicoseconds = lastValue.SourcePicoseconds
                                };
                            }

                            // If no good value has arrived yet, the default for the field's data
                            // type and value rank is written without timestamps.
                            return new DataValue
                            {
                                WrappedValue = TypeUtils.GetDefaultValue(fieldMetaData.DataType, fieldMetaData.ValueRank),
                                StatusCode = sourceUpdatable ? StatusCodes.UncertainLastUsableValue : StatusCodes.Good
                            };
                        }

                    case OverrideValueHandling.Disabled:
                    default:
                        {
                            // The bad status is passed through without a value. It is kept even
                            // when StatusWrite is missing, because Disabled is excluded from
                            // status trimming.
                            return new DataValue
                            {
                                StatusCode = value.StatusCode,
                                SourceTimestamp = sourceTimestamp,
                                SourcePicoseconds = sourcePicoseconds
                            };
                        }
                }
            }

            /// <summary>
            /// The write runs synchronously, and every batch overwrites HasWriteError, so a fully
            /// good batch after a failing one clears the flag.
            /// </summary>
            private void WriteValues(List<WriteValue> writeValues)
            {
                var results = m_variableWriter.WriteValues(writeValues);
                m_model.OnWriteValues(results);
            }
            #endregion
        }
        #endregion

        #region ITargetVariablesMethods

        /// <summary>
        /// The results from the AddTargetVariables operation.
        /// </summary>
        public struct AddTargetVariablesAsyncResult
        {
            /// <summary>
            /// The overall status of the call; AddResults holds one status per requested target and
            /// is copied to the output only when StatusCode is good.
            /// </summary>
            public StatusCode StatusCode;
            public StatusCode[] AddResults;
        }

        /// <summary>
        /// The results from the RemoveTargetVariables operation.
        /// </summary>
        public struct RemoveTargetVariablesAsyncResult
        {
            /// <summary>
            /// As for the add result, RemoveResults reaches the output argument only when
            /// StatusCode is good.
            /// </summary>
            public StatusCode StatusCode;
            public StatusCode[] RemoveResults;
        }
        #endregion

        #endregion
    }
    #endregion
}
