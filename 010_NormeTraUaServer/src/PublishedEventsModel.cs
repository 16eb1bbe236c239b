/*
 * Publishes a data set whose source is events, keeping the event notifier, content filter and
 * selected fields that configuration sets through the constructor or Update and that ToDataType
 * writes back out. Subscribe creates a private DataSet message source, registers a writer and asks
 * the variable service to monitor events. Each event's field values are appended to that source's
 * queue, and Next drains the queue into Event messages with consecutive sequence numbers, or
 * returns a KeepAlive when the queue is empty. Disposing the source unregisters the writer and
 * releases the monitor. ModifyFieldSelection calls, sync or async, go to a pluggable
 * implementation or to the model itself.
 */
using System;
using System.Collections.Generic;
using System.Threading;
using System.Threading.Tasks;
using NormeTra.UaBase;

namespace NormeTra.UaServer
{
    /// <summary>
    /// The Published Event Model. 
    /// </summary>
    [UaTypeDefinitionAttribute(NodeId = 14572, NamespaceUri = "http://opcfoundation.org/UA/")]
    public class PublishedEventsModel : PublishedDataSetModel, IMethodDispatcher
    {
        #region Private Classes
        /// <summary>
        /// Result of the async ModifyFieldSelection call; DispatchMethodAsync copies
        /// NewConfigurationVersion into the output arguments only when StatusCode is good.
        /// </summary>
        public struct ModifyFieldSelectionAsyncResult
        {
            public StatusCode StatusCode;
            public ConfigurationVersionDataType NewConfigurationVersion;
        }

        /// <summary>
        /// Message source for one subscription: the event callback calls Add, possibly from other
        /// threads, and the publisher calls Next. The queue array is swapped whole and never
        /// changed in place, so the two sides need no lock.
        /// </summary>
        private class DataSet : IDataSetMessageSource, IDisposable
        {
            #region Constructor

            /// <summary>
            /// The queue starts empty, so a Next call before any event arrives yields a keep-alive
            /// or nothing, and numbering starts at the caller's startSequenceNumber.
            /// </summary>
            public DataSet(PublishedEventsModel dataSetModel, DataSetMetaDataType metaDataType, uint startSequenceNumber)
            {
                m_dataSetModel = dataSetModel;
                m_metaData = metaDataType;
                m_sequenceNumber = startSequenceNumber;
                m_fieldsQueue = Array.Empty<Variant[]>();
            }

            #endregion
            #region IDisposable

            /// <summary>
            /// Holds the event-monitoring handle, which Subscribe sets after the object is
            /// constructed.
            /// </summary>
            public IDisposable Disposable
            {
                set => m_disposable = value;
                get => m_disposable;
            }

            public void Dispose()
            {
                // Swapping in null means only the first Dispose that finds a handle unregisters
                // the writer and releases it; later calls see null and do nothing.
                var disposable = Interlocked.Exchange(ref m_disposable, null);
                
                if (disposable != null)
                {
                    m_dataSetModel.UnregisterWriter();
                    disposable.Dispose();
                }
            }
            #endregion
            #region IDataSetMessageSource Members

            public uint NextSequenceNumber => m_sequenceNumber;
            public uint KeyFrameCount => 0;

            public DataSetMetaDataType MetaData => m_metaData;

            /// <summary>
            /// Copy-on-write append: build a longer copy, then publish it only if no other Add or
            /// Next replaced the array meanwhile, else retry. Example: with 2 queued, Add builds a
            /// 3-element copy; if Next emptied the queue first, the swap fails and the retry yields
            /// a 1-element array.
            /// </summary>
            public void Add(Variant[] dataValues)
            {
                bool sync;
                do
                {
                    var originalValue = m_fieldsQueue;
                    Variant[][] newValue = Append(originalValue, dataValues);
                    sync = Interlocked.CompareExchange(ref m_fieldsQueue, newValue, originalValue) == originalValue;
                }
                while (!sync);
            }

            public DataSetMessage[] Next(bool keepAlive)
            {
                // Takes every queued field set and leaves an empty array, so each event is emitted
                // once and any Add after this lands in the next call.
                Variant[][] fields = Interlocked.Exchange(ref m_fieldsQueue, Array.Empty<Variant[]>());

                if (fields.Length > 0)
                {
                    // One timestamp is shared by every message in the batch.
                    DateTime timestamp = DateTime.UtcNow;

                    DataSetMessage[] messages = new DataSetMessage[fields.Length];
                    
                    for (int ii = 0; ii < fields.Length; ii++)
                    {
                        // Each event message takes the current number and advances it: starting at
                        // 5 with 3 queued events gives 5, 6, 7 and NextSequenceNumber becomes 8.
                        messages[ii] = new DataSetMessage.Event()
                        {
                            SequenceNumber = m_sequenceNumber++,
                            Timestamp = timestamp,
                            Version = m_metaData.ConfigurationVersion,
                            MetaData = m_metaData,
                            EventFields = fields[ii],
                        };
                    }

                    return messages;
                }
                else if (keepAlive)
                {

                    // The keep-alive carries the next sequence number without advancing it, so the
                    // following event message reuses that number.
                    return new DataSetMessage[]
                    {
                        new DataSetMessage.KeepAlive()
                        {
                            SequenceNumber = m_sequenceNumber,
                            Timestamp = DateTime.UtcNow,
                            Version = m_metaData.ConfigurationVersion,
                            MetaData = m_metaData,
                        }
                    };
                }

                // With nothing queued and no keep-alive requested, an empty array is returned
                // rather than null.
                return Array.Empty<DataSetMessage>();
            }

            /// <summary>
            /// Returns a new array one element longer and leaves the input untouched, which the
            /// compare-and-swap in Add relies on because other threads may still hold the old
            /// array.
            /// </summary>
            private static T[] Append<T>(T[] array, T value)
            {
                int length = array.Length;
                T[] newArray = new T[length + 1];
                Array.Copy(array, newArray, array.Length);
                newArray[length] = value;
                return newArray;
            }
            #endregion
            #region IDataSetMessageSource Members

            /// <summary>
            /// Start and Stop do nothing; monitoring begins in Subscribe and ends in Dispose.
            /// </summary>
            public void Start()
            {
            }

            public void Stop()
            {
            }
            #endregion
            #region Private Fields
            private readonly PublishedEventsModel m_dataSetModel;
            private readonly DataSetMetaDataType m_metaData;
            /// <summary>
            /// Each element is one event's field values, in arrival order; the array is replaced,
            /// never modified.
            /// </summary>
            private Variant[][] m_fieldsQueue;
            private IDisposable m_disposable;
            /// <summary>
            /// Advanced only by Next, once per event message.
            /// </summary>
            private uint m_sequenceNumber;
            #endregion
        }
        #endregion

        #region Private Fields
        private NodeId m_PubSubEventNotifier;
        private ContentFilter m_Filter;
        private SimpleAttributeOperand[] m_SelectedFields;
        #endregion

        #region Constructors
        /// <summary>
        /// Takes the source settings from configuration; SelectedFields is copied into a new array,
        /// and a null collection stays null.
        /// </summary>
        internal PublishedEventsModel(IPubSubVariableService variableService, PublishedDataSetDataType dataSet, PublishedEventsDataType source) : base(variableService, dataSet)
        {
            PubSubEventNotifier = source.EventNotifier;
            Filter = source.Filter;
            SelectedFields = source.SelectedFields?.ToArray();
        }
        /// <summary>
        /// Initializes an uninitialized instance of the class.
        /// </summary>
        public PublishedEventsModel() : this(null)
        {
        }
        /// <summary>
        ///  Initializes an instance of the class that defines a instance of a PublishedEventsType ObjectType.
        /// </summary>
        public PublishedEventsModel(PublishedEventsModel template, DummyArgument dummy = null) : base(template, null)
        {
            if (template != null)
            {
                // Clones the notifier and filter; Array.Clone on SelectedFields is shallow, so the
                // new array shares its operand objects with the template.
                PubSubEventNotifier = (NodeId)((template.PubSubEventNotifier == null)?((NodeId)null): template.PubSubEventNotifier.Clone());
                Filter = (ContentFilter)((template.Filter == null)?((ContentFilter)null): template.Filter.Clone());
                SelectedFields = (SimpleAttributeOperand[])((template.SelectedFields == null)?((SimpleAttributeOperand[])null): template.SelectedFields.Clone());
            }
        }
        #endregion
        #region Public Properties
        /// <summary>
        /// The nodeId the Event that will be published..
        /// </summary>
        /// <value>
        /// The nodeId the Event that will be published.
        /// </value>
        [UaInstanceDeclarationAttribute(NamespaceUri = "http://opcfoundation.org/UA/")]
        public NodeId PubSubEventNotifier
        {
            get => m_PubSubEventNotifier;
            // All three settings are stored through the base class SetField rather than by direct
            // assignment.
            set => SetField(ref m_PubSubEventNotifier, value);
        }

        /// <summary>
        /// The Filter defines which Event fields are included into the published DataSet..
        /// </summary>
        /// <value>
        /// The Filter defines which Event fields are included into the published DataSet.
        /// </value>
        [UaInstanceDeclarationAttribute(NamespaceUri = "http://opcfoundation.org/UA/")]
        public ContentFilter Filter
        {
            get => m_Filter;
            set => SetField(ref m_Filter, value);
        }

        /// <summary>
        /// The SelectedFields defines which Event fields are included into the published DataSet..
        /// </summary>
        /// <value>
        /// The SelectedFields defines which Event fields are included into the published DataSet.
        /// </value>
        [UaInstanceDeclarationAttribute(NamespaceUri = "http://opcfoundation.org/UA/")]
        public SimpleAttributeOperand[] SelectedFields
        {
            get => m_SelectedFields;
            set => SetField(ref m_SelectedFields, value);
        }
        #endregion
        #region IMethodDispatcher Methods
        /// <summary>
        /// Gets the method dispatcher that handles the specified method.
        /// </summary>
        /// <param name="context">The context.</param>
        /// <param name="objectId">The id of the Object.</param>
        /// <param name="methodId">The id of the Method.</param>
        /// <returns>
        /// The dispatcher to use to handle the method call; null if the method id is not valid.
        /// </returns>
        public virtual CallMethodEventHandler GetMethodDispatcher(RequestContext context, NodeId objectId, NodeId methodId)
        {
            return DispatchMethod;
        }

        /// <summary>
        /// Gets the dispatcher that handles the specified method asynchronously.
        /// </summary>
        /// <param name="context">The context.</param>
        /// <param name="objectId">The id of the Object.</param>
        /// <param name="methodId">The id of the Method.</param>
        /// <returns>
        /// The dispatcher to use to handle the method call.
        /// </returns>
        public virtual CallAsyncMethodEventHandler GetAsyncMethodDispatcher(RequestContext context, NodeId objectId, NodeId methodId)
        {
            return DispatchMethodAsync;
        }

        /// <summary>
        /// Dispatches a method call.
        /// </summary>
        /// <param name="context">The context.</param>
        /// <param name="methodHandle">The method handle.</param>
        /// <param name="inputArguments">The input arguments.</param>
        /// <param name="inputArgumentResults">The input argument results.</param>
        /// <param name="outputArguments">The output arguments.</param>
        /// <returns>
        /// Any error.
        /// </returns>
        public virtual StatusCode DispatchMethod(
            RequestContext context,
            MethodHandle methodHandle,
            IList<Variant> inputArguments,
            List<StatusCode> inputArgumentResults,
            List<Variant> outputArguments)
        {
            // Looks for an implementation first in the PublishedEventsMethods property, then in
            // the model itself if a subclass implements the interface; if neither exists, the call
            // returns BadUserAccessDenied.
            IPublishedEventsMethods implementation = PublishedEventsMethods;

            if (implementation == null)
            {
                implementation = this as IPublishedEventsMethods;
            }

            if (implementation == null)
            {
                return StatusCodes.BadUserAccessDenied;
            }

            // Only ModifyFieldSelection is handled. The arguments arrive in this order:
            // configuration version (a new instance when absent), a string array, a boolean array,
            // and operands (null when absent). outputArguments[0] is assigned by index, so the
            // list must already hold a slot.
            if (methodHandle.MethodDeclarationId == MethodIds.PublishedEventsType_ModifyFieldSelection)
            {
                ConfigurationVersionDataType newConfigurationVersion;
                StatusCode result = implementation.ModifyFieldSelection(context, this, inputArguments[0].GetValue<ConfigurationVersionDataType>(new ConfigurationVersionDataType()), inputArguments[1].ToStringArray(), inputArguments[2].ToBooleanArray(), inputArguments[3].GetValue<SimpleAttributeOperand[]>((SimpleAttributeOperand[])null), out newConfigurationVersion);

                if (result.IsGood())
                {
                    outputArguments[0] = new Variant(newConfigurationVersion);
                }

                return result;
            }

            // Any other method id is rejected.
            return StatusCodes.BadMethodInvalid;
        }
        #endregion

        #region Public Members

        /// <summary>
        /// Gets or sets the published events methods..
        /// </summary>
        /// <value>
        /// The published events methods.
        /// </value>
        public IPublishedEventsMethods PublishedEventsMethods { get; set; }

        /// <summary>
        /// Gets or sets the published events asynchronous methods..
        /// </summary>
        /// <value>
        /// The published events asynchronous methods.
        /// </value>
        public IPublishedEventsAsyncMethods PublishedEventsAsyncMethods { get; set; }

        /// <summary>
        /// Dispatches a method call asynchronously.
        /// </summary>
        /// <param name="context">The context.</param>
        /// <param name="methodHandle">The method handle.</param>
        /// <param name="inputArguments">The input arguments.</param>
        /// <returns>
        /// Any error.
        /// </returns>
        public virtual async Task<CallMethodResult> DispatchMethodAsync(
            RequestContext context,
            MethodHandle methodHandle,
            IList<Variant> inputArguments)
        {
            IPublishedEventsAsyncMethods implementation = PublishedEventsAsyncMethods;

            if (implementation == null)
            {
                implementation = this as IPublishedEventsAsyncMethods;
            }

            CallMethodResult callResult = new CallMethodResult();
            StatusCodeCollection inputArgumentResults = new StatusCodeCollection();
            VariantCollection outputArguments = new VariantCollection();
            
            // With no async implementation, the async path returns BadNotImplemented, unlike the
            // sync path's BadUserAccessDenied, but still attaches the empty argument collections.
            if (implementation == null)
            {
                callResult.StatusCode = StatusCodes.BadNotImplemented;
                callResult.InputArgumentResults = inputArgumentResults;
                callResult.OutputArguments = outputArguments;
                return callResult;
            }

            if (methodHandle.MethodDeclarationId == MethodIds.PublishedEventsType_ModifyFieldSelection)
            {
                // Passes the request's cancellation token through to the implementation;
                // ConfigureAwait(false) lets the continuation run without returning to the
                // caller's synchronization context.
                ModifyFieldSelectionAsyncResult asyncResult = await implementation.ModifyFieldSelectionAsync(context, this, inputArguments[0].GetValue<ConfigurationVersionDataType>(new ConfigurationVersionDataType()), inputArguments[1].ToStringArray(), inputArguments[2].ToBooleanArray(), inputArguments[3].GetValue<SimpleAttributeOperand[]>((SimpleAttributeOperand[])null), context.CancellationToken).ConfigureAwait(false);

                callResult.StatusCode = asyncResult.StatusCode;
                
                if (callResult.StatusCode.IsGood())
                {
                    outputArguments.Add(new Variant(asyncResult.NewConfigurationVersion));
                }
            }
            else
            {
                callResult.StatusCode = StatusCodes.BadMethodInvalid;
            }

            // Input argument results are always returned empty, with the output arguments filled
            // only on success.
            callResult.InputArgumentResults = inputArgumentResults;
            callResult.OutputArguments = outputArguments;
            return callResult;
        }
        #endregion
        #region Overrides
        /// <summary>
        /// Accepts only an events data-set source: the three settings are replaced and the rest is
        /// left to the base class; any other source type returns BadTypeMismatch and changes
        /// nothing.
        /// </summary>
        internal override StatusCode Update(PublishedDataSetDataType configuration)
        {
            if (configuration.DataSetSource is PublishedEventsDataType source)
            {
                PubSubEventNotifier = source.EventNotifier;
                Filter = source.Filter;
                SelectedFields = source.SelectedFields?.ToArray();
                return base.Update(configuration);
            }

            return StatusCodes.BadTypeMismatch;
        }

        /// <summary>
        /// Each call makes an independent source with its own queue and numbering; the writer is
        /// registered before monitoring starts, and disposing the returned source undoes both.
        /// </summary>
        internal override IDataSetMessageSource Subscribe(uint keyFrameCount, uint startSequenceNumber, string[] preferredLocales, NodeId[] roles)
        {
            var model = new DataSet(this, DataSetMetaData, startSequenceNumber);
            RegisterWriter();

            // The callback appends each event's field values to this subscription's queue; keeping
            // the returned handle lets Dispose stop the monitoring.
            model.Disposable = VariableService.MonitorEvents(
                PubSubEventNotifier,
                Filter,
                SelectedFields,
                preferredLocales,
                roles,
                (fields) => model.Add(fields));

            return model;
        }

        internal override PublishedDataSetDataType ToDataType(PubSubDataTypeFlags flags)
        {
            var dataSet = base.ToDataType(flags);

            // Rebuilds the events source from the current settings, so changes made through the
            // properties or Update appear in the exported configuration.
            dataSet.DataSetSource = new PublishedEventsDataType()
            {
                EventNotifier = PubSubEventNotifier,
                Filter = Filter,
                SelectedFields = (SimpleAttributeOperandCollection)SelectedFields,
            };

            return dataSet;
        }
        #endregion
    }
}
