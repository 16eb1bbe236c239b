using NormeTra.UaBase;

namespace NormeTra.UaServer
{
	/// <summary>
	/// A PubSubDiagnosticsType for a ReaderGroup.
    /// http://opcfoundation.org/UA/i=19903
	/// </summary>
	[UaTypeDefinition(NodeId = 19903, NamespaceUri = Namespaces.OpcUa)]
	public class PubSubDiagnosticsReaderGroupModel : PubSubDiagnosticsModel
    {
        /// <summary>
        /// Resets the ReaderGroup counters.
        /// </summary>
        public override StatusCode Reset(RequestContext context, PubSubDiagnosticsModel model)
        {
            // ReceivedNetworkMessages always exists. The other two counters are optional and are
            // skipped when null.
            Counters.ReceivedNetworkMessages.Reset(false);
            Counters.ReceivedInvalidNetworkMessages?.Reset(false);
            Counters.DecryptionErrors?.Reset(false);
            return base.Reset(context, model);
        }

        /// <summary>
        /// Adds the optional invalid-message and decryption counters to the shared error sum, each
        /// counting 0 when absent. For example, a base sum of 1 with 2 and 3 gives 6.
        /// </summary>
        internal override uint CollectTotalError()
        {
            var tmp = base.CollectTotalError() + (Counters.ReceivedInvalidNetworkMessages?.Value ?? 0);
            return tmp + (Counters.DecryptionErrors?.Value ?? 0);
        }

        internal override uint CollectTotalInformation()
        {
            // Received messages count as information, not as errors. ReceivedNetworkMessages is
            // mandatory, so no null check is needed.
            return base.CollectTotalInformation() + Counters.ReceivedNetworkMessages.Value;
        }

        #region Constructors
        /// <summary>
        /// Initializes the object with the specified values.
        /// </summary>
        public PubSubDiagnosticsReaderGroupModel() : this(null) { }

        /// <summary>
        /// Initializes the object with the specified template.
        /// </summary>
        public PubSubDiagnosticsReaderGroupModel(PubSubDiagnosticsReaderGroupModel template, DummyArgument dummy = null) : base(template)
		{
			// The base-typed members created by the base constructor are replaced with
			// reader-group types so the casting getters succeed.
			if (template == null)
			{
				Counters = new global::NormeTra.UaServer.PubSubDiagnosticsReaderGroupModel.Counters_BaseObjectModel();
				LiveValues = new global::NormeTra.UaServer.PubSubDiagnosticsReaderGroupModel.LiveValues_BaseObjectModel();
				return;
			}

            Counters = new global::NormeTra.UaServer.PubSubDiagnosticsReaderGroupModel.Counters_BaseObjectModel(template.Counters);
            LiveValues = new global::NormeTra.UaServer.PubSubDiagnosticsReaderGroupModel.LiveValues_BaseObjectModel(template.LiveValues);
		}
		#endregion
		
		#region 'Counters' Property

        /// <summary>
        /// An instance declaration for the 'Counters' property.
        /// </summary>
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public new PubSubDiagnosticsReaderGroupModel.Counters_BaseObjectModel Counters
        {
            // This throws if base.Counters was set to a non-reader-group type.
            get { return (PubSubDiagnosticsReaderGroupModel.Counters_BaseObjectModel)base.Counters; }
            set { base.Counters = value; }
        }

        /// <summary>
        /// The object model for the Counters instance declaration.
        /// </summary>
        public class Counters_BaseObjectModel : PubSubDiagnosticsModel.Counters_BaseObjectModel
		{
            #region Constructors

            /// <summary>
            /// Initializes the object with the specified values.
            /// </summary>
            public Counters_BaseObjectModel(PubSubDiagnosticsReaderGroupModel.Counters_BaseObjectModel template = null, DummyArgument dummy = null) : base(template)
			{
                // Without a template, only ReceivedNetworkMessages is created. The two optional
                // counters stay null.
                if (template == null)
				{
					ReceivedNetworkMessages = new PubSubDiagnosticsCounterModel();
					return;
				}
                // Optional counters are copied only if present in the template, so absence carries
                // over to the copy.
                if (template.DecryptionErrors != null)
                {
                	DecryptionErrors = new PubSubDiagnosticsCounterModel(template.DecryptionErrors);
                }
                if (template.ReceivedInvalidNetworkMessages != null)
                {
                	ReceivedInvalidNetworkMessages = new PubSubDiagnosticsCounterModel(template.ReceivedInvalidNetworkMessages);
                }
                ReceivedNetworkMessages = new PubSubDiagnosticsCounterModel(template.ReceivedNetworkMessages);
			}
			#endregion

			#region 'DecryptionErrors' Property

            /// <summary>
            /// An instance declaration for the 'DecryptionErrors' property.
            /// </summary>
            [UaInstanceDeclaration]
			public PubSubDiagnosticsCounterModel DecryptionErrors { get; set; }
			#endregion

			#region 'ReceivedInvalidNetworkMessages' Property

            /// <summary>
            /// An instance declaration for the 'ReceivedInvalidNetworkMessages' property.
            /// </summary>
            [UaInstanceDeclaration]
			public PubSubDiagnosticsCounterModel ReceivedInvalidNetworkMessages { get; set; }
			#endregion

			#region 'ReceivedNetworkMessages' Property

            /// <summary>
            /// An instance declaration for the 'ReceivedNetworkMessages' property.
            /// </summary>
            [UaInstanceDeclaration]
			public PubSubDiagnosticsCounterModel ReceivedNetworkMessages { get; set; }
			#endregion
		}
		#endregion
		
		#region 'LiveValues' Property

        /// <summary>
        /// An instance declaration for the 'LiveValues' property.
        /// </summary>
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public new PubSubDiagnosticsReaderGroupModel.LiveValues_BaseObjectModel LiveValues
        {
            // The cast requires base.LiveValues to hold the reader-group type.
            get { return (PubSubDiagnosticsReaderGroupModel.LiveValues_BaseObjectModel)base.LiveValues; }
            set { base.LiveValues = value; }
        }

        /// <summary>
        /// The object model for the LiveValues instance declaration.
        /// </summary>
        public class LiveValues_BaseObjectModel : BaseObjectModel
		{
            #region Constructors

            /// <summary>
            /// Initializes the object with the specified values.
            /// </summary>
            public LiveValues_BaseObjectModel(PubSubDiagnosticsReaderGroupModel.LiveValues_BaseObjectModel template = null, DummyArgument dummy = null) : base(template)
			{
				// Unlike the reader and writer live values, both reader-count values are always
				// created here, with or without a template.
				if (template == null)
				{
					ConfiguredDataSetReaders = new BaseDataVariableModel<ushort>();
					OperationalDataSetReaders = new BaseDataVariableModel<ushort>();
					return;
				}
                
                ConfiguredDataSetReaders = new BaseDataVariableModel<ushort>(template.ConfiguredDataSetReaders);
                OperationalDataSetReaders = new BaseDataVariableModel<ushort>(template.OperationalDataSetReaders);
			}
			#endregion

			#region 'ConfiguredDataSetReaders' Property

            /// <summary>
            /// An instance declaration for the 'ConfiguredDataSetReaders' variable.
            /// </summary>
            [UaInstanceDeclaration]
			public BaseDataVariableModel<ushort> ConfiguredDataSetReaders { get; set; }
			#endregion

			#region 'OperationalDataSetReaders' Property

            /// <summary>
            /// An instance declaration for the 'OperationalDataSetReaders' variable.
            /// </summary>
            [UaInstanceDeclaration]
			public BaseDataVariableModel<ushort> OperationalDataSetReaders { get; set; }
			#endregion
		}
		#endregion
	}
}
