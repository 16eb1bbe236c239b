/*
 * Models one standalone subscribed dataset. The constructor takes a configuration, copies its
 * folder path, metadata and name, and builds an inner SubscribedDataSetModel whose concrete kind
 * (mirror or target variables) follows the runtime type of the configured SubscribedDataSet.
 * GetSink hands out one wrapping Sink at a time: IsConnected is set true when a sink is handed out
 * and set back to false, through the sink's poster, when that sink is disposed. The wrapping sink
 * forwards start, stop, error and data calls to the inner model's sink until it is disposed, and
 * drops them after that.
 */
namespace NormeTra.UaServer
{
    using System;
    using System.Collections;
    using System.Collections.Generic;
    using System.Linq;
    using NormeTra.UaBase;

    [UaTypeDefinition(NodeId=23828, NamespaceUri="http://opcfoundation.org/UA/")]
    public class StandaloneSubscribedDataSetModel : BaseObjectModel, ISubscribedDataSet
    {
        #region Private Fields
        private DataSetMetaDataType m_DataSetMetaData;
        private bool m_IsConnected;
        #endregion

        #region Public Properties
        [UaInstanceDeclaration(BrowseName="SubscribedDataSet", AttributeId=Attributes.NodeId)]
        public NodeId NodeId { get; set; }

        /// <summary>
        /// The name of the DataSet.
        /// </summary>
        public string Name { get; }

        /// <summary>
        /// Passed to the inner TargetVariablesModel when the configuration selects target
        /// variables; the mirror kind does not receive it.
        /// </summary>
        private protected IPubSubVariableService VariableService { get; }

        public string[] DataSetFolder { get; }

        /// <summary>
        /// Built on each read from a copy of DataSetFolder with Name appended, so callers cannot
        /// change DataSetFolder through it; for folder ["a","b"] and name "ds" it yields a, b, ds,
        /// and for a null folder just ds.
        /// </summary>
        public IEnumerable<string> FullPath
        {
            get
            {
                var path = DataSetFolder?.ToList() ?? new List<string>();
                path.Add(Name);
                return path;
            }
        }
        #endregion

        #region Constructors
        internal StandaloneSubscribedDataSetModel(IPubSubVariableService variableService, StandaloneSubscribedDataSetDataType configuration)
        {
            VariableService = variableService;
            // Copied into a new array so later changes to the configuration's collection do not
            // reach this model; a null folder stays null.
            DataSetFolder = configuration.DataSetFolder?.ToArray();
            DataSetMetaData = configuration.DataSetMetaData;
            Name = configuration.Name;
            // The mirror kind receives a path holding only the dataset name and passes it on as
            // the parent path of its mirrored variables.
            SubscribedDataSet = CreateSubscribedDataSet(new string[] { Name }, configuration.SubscribedDataSet, configuration.DataSetMetaData, variableService);
        }

        /// <summary>
        /// Selects the inner model by the runtime type of the configured SubscribedDataSet. A
        /// missing or unrecognised type is rejected with BadConfigurationError, so the standalone
        /// dataset is never built without an inner model.
        /// </summary>
        private static SubscribedDataSetModel CreateSubscribedDataSet(string[] fullPath, SubscribedDataSetDataType subscribedDataSet, DataSetMetaDataType metaData, IPubSubVariableService variableService)
        {
            switch (subscribedDataSet)
            {
                case SubscribedDataSetMirrorDataType mirror:
                    return new SubscribedDataSetMirrorModel(fullPath, mirror, metaData);
                case TargetVariablesDataType targetVariables:
                    return new TargetVariablesModel(variableService, targetVariables, metaData);
                case null:
                    throw new StatusException(StatusCodes.BadConfigurationError, "DataSetReader does not contain a SubscribedDataSet");
                default:
                    throw new StatusException(StatusCodes.BadConfigurationError, $"Unknown SubscribedDataType {subscribedDataSet.GetType()}.");
            }
        }

        /// <summary>
        /// Only one consumer may be connected at a time: a second call before the first sink is
        /// disposed throws InvalidOperationException. The flag is set before the inner sink is
        /// requested, and the roles are passed through unchanged.
        /// </summary>
        internal IDataSetMessageSink GetSink(NodeId[] roles)
        {
            if (IsConnected)
            {
                throw new InvalidOperationException("The StandaloneSubscribedDataSet " + Name + " is already connected.");
            }

            IsConnected = true;
            var innerSink = SubscribedDataSet.GetSink(roles);
            return new Sink(this, innerSink);
        }

        /// <summary>
        /// Explicit interface implementation, so callers going through ISubscribedDataSet get the
        /// same single-connection check.
        /// </summary>
        IDataSetMessageSink ISubscribedDataSet.GetSink(NodeId[] roles)
        {
            return GetSink(roles);
        }
        #endregion

        /// <summary>
        /// A standalone SubscribedDataSet.
        /// </summary>
        public StandaloneSubscribedDataSetModel() : this((StandaloneSubscribedDataSetModel)null)
        {
        }

        /// <summary>
        /// A standalone SubscribedDataSet.
        /// </summary>
        /// <param name="template">The browse name, DisplayName, NodeId and description are set to the values of the template.</param>
        public StandaloneSubscribedDataSetModel(StandaloneSubscribedDataSetModel template, DummyArgument dummy = null) : base(template)
        {
            // Without a template, a fresh empty inner SubscribedDataSetModel is created. With one,
            // the metadata is cloned, the connection flag is copied and the template's inner model
            // serves as the template of a new SubscribedDataSetModel.
            if (template == null)
            {
                SubscribedDataSet = new SubscribedDataSetModel();
            }
            else
            {
                DataSetMetaData = template.DataSetMetaData?.Clone() as DataSetMetaDataType;
                IsConnected = template.IsConnected;
                SubscribedDataSet = new SubscribedDataSetModel(template.SubscribedDataSet);
            }
        }
        #region Public Properties

        /// <summary>
        /// Contains the static metadata that describes the structure and contents of a DataSet.
        /// </summary>
        [UaInstanceDeclaration(NamespaceUri="http://opcfoundation.org/UA/")]
        public DataSetMetaDataType DataSetMetaData
        {
            get { return m_DataSetMetaData;  }

            set { this.SetField<DataSetMetaDataType>(ref m_DataSetMetaData, value, "DataSetMetaData"); }
        }

        /// <summary>
        /// Indicates whether the DataSetReader actively listens to its configured message groups because it is connected to a DataSetWriter.
        /// </summary>
        [UaInstanceDeclaration(NamespaceUri="http://opcfoundation.org/UA/")]
        public bool IsConnected
        {
            get { return m_IsConnected;  }

            set { this.SetField<bool>(ref m_IsConnected, value, "IsConnected"); }
        }

        [UaInstanceDeclaration(NamespaceUri="http://opcfoundation.org/UA/")]
        public SubscribedDataSetModel SubscribedDataSet { get; set; }
        #endregion

        #region Sink class
        /// <summary>
        /// Wraps the inner model's sink so that disposing it both releases the inner sink and
        /// clears the owner's IsConnected flag, which allows GetSink to succeed again.
        /// </summary>
        private class Sink : IDataSetMessageSink, IDisposable
        {
            private readonly SynchronizationContextPoster m_poster;
            private readonly StandaloneSubscribedDataSetModel m_model;
            private readonly IDataSetMessageSink m_innerSink;
            private bool m_disposed;

            public Sink(StandaloneSubscribedDataSetModel model, IDataSetMessageSink innerSink)
            {
                m_poster = SynchronizationContextPoster.Create();
                m_model = model;
                m_innerSink = innerSink;
            }

            /// <summary>
            /// The inner sink is disposed first, then m_disposed blocks further forwarding. The
            /// IsConnected reset is posted through the poster created with this sink instead of
            /// being set directly, and the poster is disposed after that post.
            /// </summary>
            public void Dispose()
            {
                ((IDisposable)m_innerSink).Dispose();
                m_disposed = true;
                m_poster.Post(m => ((StandaloneSubscribedDataSetModel)m).IsConnected = false, m_model);
                m_poster.Dispose();
            }

            public void OnError(StatusCode error)
            {
                // Calls arriving after Dispose are dropped rather than reaching the disposed inner
                // sink; the same guard applies to OnNext, OnStart and OnStop.
                if (!m_disposed)
                {
                    m_innerSink.OnError(error);
                }
            }

            public void OnNext(IList<DataSetMessage> messages)
            {
                if (!m_disposed)
                {
                    m_innerSink.OnNext(messages);
                }
            }

            public void OnStart()
            {
                if (!m_disposed)
                {
                    m_innerSink.OnStart();
                }
            }

            public void OnStop()
            {
                if (!m_disposed)
                {
                    m_innerSink.OnStop();
                }
            }
        }
        #endregion
    }
}
