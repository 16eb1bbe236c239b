/*
 * Publishes a list of monitored variables as a PubSub data set and handles the AddVariables and
 * RemoveVariables method calls for it. Subscribe registers a writer on the base model and asks the
 * variable service to monitor the PublishedData entries. Each (index, value) callback is routed
 * into a slot of a private DataSet, and a configured substitute is swapped in when a value turns
 * bad. Callers then pull messages from that DataSet with Next, which gives a key frame once per
 * keyFrameCount calls and otherwise a delta frame of changed values, a keep-alive, or nothing.
 * Disposing the DataSet ends monitoring and unregisters the writer at most once. Method calls go
 * to an assigned handler, or to the model itself when a derived class implements the handler
 * interface.
 */
#region Using Directives

using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;

using NormeTra.UaBase;

#endregion

namespace NormeTra.UaServer
{
    /// <summary>
    /// Stores an instance of the PublishedDataItemsType ObjectType.
    /// </summary>
    [UaTypeDefinition(NodeId = 14534, NamespaceUri = "http://opcfoundation.org/UA/")]
    public class PublishedDataItemsModel : PublishedDataSetModel, IMethodDispatcher
    {
        #region Constructors
        /// <remarks />
        internal PublishedDataItemsModel(IPubSubVariableService variableService, PublishedDataSetDataType dataSet, PublishedDataItemsDataType source)
        : base(variableService, dataSet)
        {
            // ToArray gives the model its own array, so later changes to the incoming
            // configuration's collection do not reach it; a null list stays null.
            PublishedData = source.PublishedData
                ?.ToArray();
        }

        /// <inheritdoc />
        internal override StatusCode Update(PublishedDataSetDataType configuration)
        {
            // Only a configuration whose source is a published-items source is accepted; any other
            // source returns BadRequestNotAllowed and leaves the model unchanged.
            if (configuration.DataSetSource is PublishedDataItemsDataType source)
            {
                // PublishedData is replaced before the base check runs, so it keeps the new list
                // even when base.Update returns BadRequestNotAllowed for a different folder. A
                // running monitor callback reads the property on each call, so it sees the new
                // array from then on.
                PublishedData = source.PublishedData?.ToArray();
                return base.Update(configuration);
            }

            return StatusCodes.BadRequestNotAllowed;
        }

        /// <inheritdoc />
        internal override IDataSetMessageSource Subscribe(uint keyFrameCount, uint startSequenceNumber, string[] preferredLocales, NodeId[] roles)
        {
            // The DataSet is sized from DataSetMetaData.Fields, not from PublishedData, so each
            // callback index must be below the metadata field count or the indexer throws.
            var dataSet = new DataSet(this, DataSetMetaData, keyFrameCount, startSequenceNumber);
            // Raises the base usage count so IsConnected can turn true; DataSet.Dispose lowers it
            // again when it releases the monitoring handle.
            RegisterWriter();

            // The callback receives the position i of an entry in PublishedData and its latest
            // value. The returned handle is kept on the DataSet, so disposing the DataSet stops
            // monitoring.
            dataSet.Disposable = VariableService.MonitorDataItems(PublishedData, preferredLocales, roles, (i, dv) =>
            {
                // A bad value is replaced only when a substitute is configured for that index.
                // Example: entry 2 reports a bad status and has substitute 0, so slot 2 holds 0
                // with status UncertainSubstituteValue and the source timestamp of the bad
                // reading.
                if (dv.StatusCode.IsBad() && i < PublishedData.Length && !PublishedData[i].SubstituteValue.IsNull)
                {
                    dataSet[i] = new()
                    {
                        WrappedValue = PublishedData[i].SubstituteValue,
                        SourceTimestamp = dv.SourceTimestamp,
                        SourcePicoseconds = dv.SourcePicoseconds,
                        StatusCode = StatusCodes.UncertainSubstituteValue,
                    };
                }
                else
                {
                    // Good and uncertain values, and bad values without a substitute, are stored
                    // as received; the next call to Next compares them against the last published
                    // ones.
                    dataSet[i] = dv;
                }
            });

            return dataSet;
        }

        /// <inheritdoc />
        internal override PublishedDataSetDataType ToDataType(PubSubDataTypeFlags flags)
        {
            // The base fills the folder, metadata, name and extension fields. This override adds
            // the item list as the data set source, passing the model's own array without copying
            // it.
            var result = base.ToDataType(flags);
            result.DataSetSource = new PublishedDataItemsDataType()
            {
                PublishedData = PublishedData,
            };
            return result;
        }
        #endregion

        #region Constructors
        /// <remarks />
        public PublishedDataItemsModel()
        :
            this(null)
        {
        }

        /// <remarks />
        public PublishedDataItemsModel(
            PublishedDataItemsModel template,
            DummyArgument dummy = null)
        :
            base(template)
        {
            if (template != null)
            {
                var publishedData = template.PublishedData;
                // Array.Clone makes a shallow copy: the new model gets its own array, but its
                // PublishedVariableDataType elements are the same objects as the template's.
                PublishedData = publishedData == null ? null : publishedData.Clone() as PublishedVariableDataType[];
            }
        }
        #endregion

        #region Public Properties
        /// <remarks />
        [UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
        public PublishedVariableDataType[] PublishedData
        {
            get
            {
                return m_PublishedData;
            }

            set
            {
                SetField(ref m_PublishedData, value, nameof(PublishedData));
            }
        }
        #endregion

        #region Private Fields
        private PublishedVariableDataType[] m_PublishedData;
        #endregion

        #region Public Methods
        /// <summary>
        /// Called when the method dispatcher needs to be fetched, e.g. when a client makes a call.
        /// </summary>
        public virtual CallMethodEventHandler GetMethodDispatcher(RequestContext context, NodeId objectId, NodeId methodId)
        {
            // The same dispatcher is returned for every object and method id; DispatchMethod
            // chooses the operation by method declaration id.
            return DispatchMethod;
        }

        /// <summary>
        /// Called when the asynchronous method dispatcher needs to be fetched, e.g. when a client makes a call.
        /// </summary>
        public virtual CallAsyncMethodEventHandler GetAsyncMethodDispatcher(RequestContext context, NodeId objectId, NodeId methodId)
        {
            return DispatchMethodAsync;
        }

        /// <summary>
        /// Called to call a method on the node.
        /// </summary>
        public virtual StatusCode DispatchMethod(RequestContext context, MethodHandle methodHandle, IList<Variant> inputArguments, List<StatusCode> inputArgumentResults, List<Variant> outputArguments)
        {
            // An assigned PublishedDataItemsMethods handler takes precedence; otherwise a derived
            // class that implements the interface handles the call itself. With neither, this path
            // returns BadUserAccessDenied, while the async path returns BadNotImplemented.
            var methods = PublishedDataItemsMethods ?? this as IPublishedDataItemsMethods;
            if (methods == null)
            {
                return StatusCodes.BadUserAccessDenied;
            }

            // Inputs are read by position without a count check, so four arguments must be
            // present: a configuration version, a string array, a boolean array and a variable
            // array. The values given to GetValue serve as its fallbacks.
            if (methodHandle.MethodDeclarationId == MethodIds.PublishedDataItemsType_AddVariables)
            {
                var result = methods.AddVariables(
                    context,
                    this,
                    inputArguments[0].GetValue(new ConfigurationVersionDataType()),
                    inputArguments[1].ToStringArray(),
                    inputArguments[2].ToBooleanArray(),
                    inputArguments[3].GetValue<PublishedVariableDataType[]>(null),
                    out var newConfigurationVersion,
                    out var addResults
                );

                // Outputs are written only on success, into slots 0 and 1, so outputArguments must
                // already hold two entries; on failure they are left as they were.
                if (result.IsGood())
                {
                    outputArguments[0] = new Variant(newConfigurationVersion);
                    outputArguments[1] = new Variant(addResults);
                }

                return result;
            }

            if (methodHandle.MethodDeclarationId == MethodIds.PublishedDataItemsType_RemoveVariables)
            {
                // RemoveVariables takes a configuration version and an array of unsigned integers,
                // read by position as above.
                var result = methods.RemoveVariables(
                    context,
                    this,
                    inputArguments[0].GetValue(new ConfigurationVersionDataType()),
                    inputArguments[1].ToUInt32Array(),
                    out var newConfigurationVersion,
                    out var removeResults
                );

                if (result.IsGood())
                {
                    outputArguments[0] = new Variant(newConfigurationVersion);
                    outputArguments[1] = new Variant(removeResults);
                }

                return result;
            }

            // Any other method declaration id on this object is rejected.
            return StatusCodes.BadMethodInvalid;
        }

        /// <inheritdoc />
        public IPublishedDataItemsMethods PublishedDataItemsMethods { get; set; }

        /// <inheritdoc />
        public IPublishedDataItemsAsyncMethods PublishedDataItemsAsyncMethods { get; set; }

        /// <remarks />
        public virtual async Task<CallMethodResult> DispatchMethodAsync(RequestContext context, MethodHandle methodHandle, IList<Variant> inputArguments)
        {
            var methods = PublishedDataItemsAsyncMethods ?? this as IPublishedDataItemsAsyncMethods;
            // No input argument is checked here, so the returned InputArgumentResults collection
            // stays empty.
            var inputArgumentResults = new StatusCodeCollection();
            var outputArguments = new VariantCollection();
            StatusCode result;

            if (methods == null)
            {
                result = StatusCodes.BadNotImplemented;
            }
            else if (methodHandle.MethodDeclarationId == MethodIds.PublishedDataItemsType_AddVariables)
            {
                // The request's cancellation token is passed on, and ConfigureAwait(false) lets
                // the continuation run without the captured context.
                var resultArguments = await methods.AddVariablesAsync(
                    context,
                    this,
                    inputArguments[0].GetValue(new ConfigurationVersionDataType()),
                    inputArguments[1].ToStringArray(),
                    inputArguments[2].ToBooleanArray(),
                    inputArguments[3].GetValue<PublishedVariableDataType[]>(null),
                    context.CancellationToken).ConfigureAwait(false);

                result = resultArguments.StatusCode;

                // On success the two outputs are appended in order, the new configuration version
                // and then the per-variable results; on failure the output list stays empty.
                if (result.IsGood())
                {
                    outputArguments.Add(new Variant(resultArguments.NewConfigurationVersion));
                    outputArguments.Add(new Variant(resultArguments.AddResults));
                }
            }
            else if (methodHandle.MethodDeclarationId == MethodIds.PublishedDataItemsType_RemoveVariables)
            {
                var resultArguments = await methods.RemoveVariablesAsync(
                    context,
                    this,
                    inputArguments[0].GetValue(new ConfigurationVersionDataType()),
                    inputArguments[1].ToUInt32Array(),
                    context.CancellationToken).ConfigureAwait(false);

                result = resultArguments.StatusCode;

                if (result.IsGood())
                {
                    outputArguments.Add(new Variant(resultArguments.NewConfigurationVersion));
                    outputArguments.Add(new Variant(resultArguments.RemoveResults));
                }
            }
            else
            {
                result = StatusCodes.BadMethodInvalid;
            }

            return new CallMethodResult()
            {
                StatusCode = result,
                InputArgumentResults = inputArgumentResults,
                OutputArguments = outputArguments
            };
        }
        #endregion

        #region Private types
        /// <summary>
        /// Message source returned by Subscribe. The monitor callback writes the newest value for
        /// each field into m_fields, and Next compares those values against m_lastPublished to
        /// build delta frames, refreshing the whole baseline on each key frame.
        /// </summary>
        private class DataSet : IDataSetMessageSource, IDisposable
        {
            public IDisposable Disposable { get => m_disposable; set => m_disposable = value; }
            public uint NextSequenceNumber => m_sequenceNumber;
            public uint KeyFrameCount => m_keyFrameCount;
            public DataSetMetaDataType MetaData => m_metaData;

            public DataSet(
                PublishedDataItemsModel dataSetModel,
                DataSetMetaDataType metaData,
                uint keyFrameCount,
                uint startSequenceNumber)
            {
                // Metadata is required because its field count fixes the size of both value arrays
                // for the life of the subscription.
                if (metaData == null) throw new ArgumentNullException();
                m_dataSetModel = dataSetModel;
                m_metaData = metaData;
                m_fieldsCount = metaData.Fields.Count;
                m_fields = new DataValue[m_fieldsCount];
                m_lastPublished = new DataValue[m_fieldsCount];
                m_keyFrameCount = keyFrameCount;
                m_sequenceNumber = startSequenceNumber;
            }

            public void Dispose()
            {
                // Interlocked.Exchange takes the handle and clears it in one step, so repeated or
                // concurrent Dispose calls release the subscription and unregister the writer only
                // once. If no handle was ever set, the usage count is not lowered.
                if (Interlocked.Exchange(ref m_disposable, null) is IDisposable disposable)
                {
                    disposable.Dispose();

                    m_dataSetModel.UnregisterWriter();
                }
            }

            public DataValue this[int index] { get => m_fields[index]; set => m_fields[index] = value; }

            /// <summary>
            /// Start and Stop do nothing because values arrive through the monitoring set up in
            /// Subscribe, not through a loop run by this class.
            /// </summary>
            public void Start()
            {
                // do nothing
            }

            public void Stop()
            {
                // do nothing
            }

            public DataSetMessage[] Next(bool keepAlive)
            {
                // The counter is raised before the test. With keyFrameCount 3, calls one and two
                // give delta output, and call three gives a key frame and resets the counter to
                // zero. With 1, every call is a key frame. With 0, the counter is at least 1 after
                // the increment and matches only after wrapping past uint.MaxValue.
                m_frameCounter++;

                if (m_frameCounter == m_keyFrameCount)
                {
                    m_frameCounter = 0;

                    // A key frame carries every slot, including null ones for fields with no value
                    // received yet, and its copy becomes the new delta baseline.
                    DataValue[] fields = GetKeyFrameFields();
                    StatusCode status = GetCommonStatusCode(fields);

                    return new DataSetMessage[]
                    {
                        new DataSetMessage.DataKeyFrame()
                        {
                            // Key and delta frames each consume a sequence number; the keep-alive
                            // below reports the next number without consuming it.
                            SequenceNumber = m_sequenceNumber++,
                            Timestamp = DateTime.UtcNow,
                            Version = m_metaData.ConfigurationVersion,
                            MetaData = m_metaData,
                            DataSetFields = fields,
                            Status = status
                        }
                    };
                }

                var deltaFrameFields = GetDeltaFrameFields();
                var deltaFrameStatus = GetCommonStatusCode(deltaFrameFields);

                // A delta frame is sent only when at least one field's value differs from what was
                // last published.
                if (deltaFrameFields.Length > 0)
                {
                    return new DataSetMessage[]
                    {
                        new DataSetMessage.DataDeltaFrame()
                        {
                            SequenceNumber = m_sequenceNumber++,
                            Timestamp = DateTime.UtcNow,
                            Version = m_metaData.ConfigurationVersion,
                            MetaData = m_metaData,
                            DeltaFrameFields = deltaFrameFields,
                            Status = deltaFrameStatus
                        }
                    };
                }

                // When nothing changed, a keep-alive is sent only if the caller asks for one.
                if (keepAlive)
                {
                    return new DataSetMessage[]
                    {
                        new DataSetMessage.KeepAlive()
                        {
                            SequenceNumber = m_sequenceNumber,
                            Timestamp = DateTime.UtcNow,
                            Version = m_metaData.ConfigurationVersion,
                            MetaData = m_metaData
                        }
                    };
                }

                return Array.Empty<DataSetMessage>(); // no data message to send
            }

            /// <summary>
            /// Good, bad and uncertain fields are all counted for the result. A null field slot,
            /// not yet received, is skipped.
            /// </summary>
            private static StatusCode GetCommonStatusCode(DataValue[] fields)
            {
                int uncertain = 0, bad = 0, good = 0;

                foreach (var item in fields)
                {
                    if (item == null)
                    {
                        continue;
                    }

                    var itemStatus = item.StatusCode;

                    if (itemStatus.IsBad())
                    {
                        bad++;
                    }
                    else if (itemStatus.IsUncertain())
                    {
                        uncertain++;
                    }
                    else
                    {
                        good++;
                    }
                }

                return GetCommonStatusCode(uncertain, bad, good);
            }

            /// <summary>
            /// Delta entries are never null, because GetDeltaFrameFields adds a field only when it
            /// holds a value.
            /// </summary>
            private StatusCode GetCommonStatusCode(KeyValuePair<ushort, DataValue>[] fields)
            {
                int uncertain = 0, bad = 0, good = 0;

                foreach (var item in fields)
                {
                    var itemStatus = item.Value.StatusCode;

                    if (itemStatus.IsBad())
                    {
                        bad++;
                    }
                    else if (itemStatus.IsUncertain())
                    {
                        uncertain++;
                    }
                    else
                    {
                        good++;
                    }
                }

                return GetCommonStatusCode(uncertain, bad, good);
            }

            /// <summary>
            /// Combines the counts. Only bad fields give Bad; bad fields mixed with good or
            /// uncertain ones give UncertainSubNormal; uncertain fields without bad ones give
            /// Uncertain; all good, or no counted fields, give Good. Example: 2 good and 1 bad give
            /// UncertainSubNormal.
            /// </summary>
            private static StatusCode GetCommonStatusCode(int uncertain, int bad, int good)
            {
                if (bad != 0 && good == 0 && uncertain == 0)
                {
                    return StatusCodes.Bad;
                }
                else if (bad != 0)
                {
                    return StatusCodes.UncertainSubNormal;
                }
                else if (uncertain != 0)
                {
                    return StatusCodes.Uncertain;
                }

                return StatusCodes.Good;
            }

            private DataValue[] GetKeyFrameFields()
            {
                // ToArray copies the slots, so later callback writes to m_fields do not alter the
                // frame; the same copy is kept as m_lastPublished.
                DataValue[] result = m_fields.ToArray();
                m_lastPublished = result;
                return result;
            }

            private KeyValuePair<ushort, DataValue>[] GetDeltaFrameFields()
            {
                var result = new List<KeyValuePair<ushort, DataValue>>(m_fieldsCount);

                for (ushort i = 0; i < m_fieldsCount; i++)
                {
                    var scan = m_fields[i];
                    var last = m_lastPublished[i];

                    var value1 = scan?.WrappedValue;
                    var value2 = last?.WrappedValue;

                    // Only the wrapped value is compared, so a change of status or timestamp with
                    // an equal value is not sent. A slot with no value yet is skipped and keeps
                    // its old baseline.
                    if (value1 != null && !Equals(value1, value2))
                    {
                        result.Add(new(i, scan));
                        // The baseline moves for each field as it is sent, so an unchanged field
                        // stays out of the following delta frames.
                        m_lastPublished[i] = scan;
                    }
                }

                return result.ToArray();
            }

            private readonly PublishedDataItemsModel m_dataSetModel;
            private readonly DataSetMetaDataType m_metaData;
            private readonly int m_fieldsCount;
            private readonly DataValue[] m_fields;
            private readonly uint m_keyFrameCount;
            /// <summary>
            /// Not readonly because each key frame swaps in a new baseline array.
            /// </summary>
            private DataValue[] m_lastPublished;
            /// <summary>
            /// Calls to Next since the last key frame, compared against m_keyFrameCount.
            /// </summary>
            private uint m_frameCounter;
            private uint m_sequenceNumber;
            private IDisposable m_disposable;
        }

        /// <summary>
        /// Stores the result of an asynchronous AddVariables call.
        /// </summary>
        public struct AddVariablesAsyncResult
        {
            /// <remarks />
            public StatusCode StatusCode;
            /// <remarks />
            public ConfigurationVersionDataType NewConfigurationVersion;
            /// <remarks />
            public StatusCode[] AddResults;
        }

        /// <summary>
        /// Stores the result of an asynchronous RemoveVariables call.
        /// </summary>
        public struct RemoveVariablesAsyncResult
        {
            /// <remarks />
            public StatusCode StatusCode;
            /// <remarks />
            public ConfigurationVersionDataType NewConfigurationVersion;
            /// <remarks />
            public StatusCode[] RemoveResults;
        }

        #endregion
    }
}
