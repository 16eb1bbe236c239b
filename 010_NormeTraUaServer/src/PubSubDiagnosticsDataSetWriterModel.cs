using NormeTra.UaBase;

namespace NormeTra.UaServer
{
	/// <summary>
	/// A PubSubDiagnosticsType for a DataSetWriter.
    /// http://opcfoundation.org/UA/i=19968
	/// </summary>
	[UaTypeDefinition(NodeId = 19968, NamespaceUri = Namespaces.OpcUa)]
	public class PubSubDiagnosticsDataSetWriterModel : PubSubDiagnosticsModel
    {
        /// <summary>
        /// Resets the DataSetWriter counters.
        /// </summary>
        public override StatusCode Reset(RequestContext context, PubSubDiagnosticsModel model)
        {
            // The writer's FailedDataSetMessages counter is cleared before the base call, which
            // clears the state counters and the totals.
            Counters.FailedDataSetMessages.Reset(false);
            return base.Reset(context, model);
        }

        /// <summary>
        /// TotalError for a writer is the shared error sum plus FailedDataSetMessages. For example,
        /// StateError 1, no additional error counters and 4 failed messages give 5.
        /// </summary>
        internal override uint CollectTotalError()
        {
            return base.CollectTotalError() + Counters.FailedDataSetMessages.Value;
        }

        #region Constructors
        /// <summary>
        /// Initializes the object with the specified values.
        /// </summary>
        public PubSubDiagnosticsDataSetWriterModel() : this(null) { }

        /// <summary>
        /// Initializes the object with the specified template.
        /// </summary>
        public PubSubDiagnosticsDataSetWriterModel(PubSubDiagnosticsDataSetWriterModel template, DummyArgument dummy = null) : base(template)
		{
			// The base constructor has already filled Counters and LiveValues with base types.
			// They are replaced with writer-specific types so the casting getters below succeed.
			if (template == null)
			{
				// Only FailedDataSetMessages is created. All writer live values start as null.
				Counters = new global::NormeTra.UaServer.PubSubDiagnosticsDataSetWriterModel.Counters_BaseObjectModel();
				LiveValues = new global::NormeTra.UaServer.PubSubDiagnosticsDataSetWriterModel.LiveValues_BaseObjectModel();
				return;
			}
            // The template's counters are copied into new instances rather than shared.
            Counters = new global::NormeTra.UaServer.PubSubDiagnosticsDataSetWriterModel.Counters_BaseObjectModel(template.Counters);
            LiveValues = new global::NormeTra.UaServer.PubSubDiagnosticsDataSetWriterModel.LiveValues_BaseObjectModel(template.LiveValues);
		}
		#endregion
		
		#region 'Counters' Property

        /// <summary>
        /// An instance declaration for the 'Counters' property.
        /// </summary>
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public new PubSubDiagnosticsDataSetWriterModel.Counters_BaseObjectModel Counters
        {
            // This throws if base.Counters was set to an object that is not the writer-specific
            // type.
            get { return (PubSubDiagnosticsDataSetWriterModel.Counters_BaseObjectModel)base.Counters; }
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
            public Counters_BaseObjectModel(PubSubDiagnosticsDataSetWriterModel.Counters_BaseObjectModel template = null, DummyArgument dummy = null) : base(template)
			{
                // FailedDataSetMessages is always created, with or without a template, so Reset
                // and CollectTotalError can use it without a null check.
                if (template == null)
				{
					FailedDataSetMessages = new PubSubDiagnosticsCounterModel();
					return;
				}
                FailedDataSetMessages = new PubSubDiagnosticsCounterModel(template.FailedDataSetMessages);
			}
			#endregion

			#region 'FailedDataSetMessages' Property

            /// <summary>
            /// An instance declaration for the 'FailedDataSetMessages' property.
            /// </summary>
            [UaInstanceDeclaration]
			public PubSubDiagnosticsCounterModel FailedDataSetMessages { get; set; }
			#endregion
		}
		#endregion
		
		#region 'LiveValues' Property

        /// <summary>
        /// An instance declaration for the 'LiveValues' property.
        /// </summary>
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public new PubSubDiagnosticsDataSetWriterModel.LiveValues_BaseObjectModel LiveValues
        {
            // The cast requires base.LiveValues to hold the writer-specific type, which both
            // constructors set.
            get { return (PubSubDiagnosticsDataSetWriterModel.LiveValues_BaseObjectModel)base.LiveValues; }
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
            public LiveValues_BaseObjectModel(PubSubDiagnosticsDataSetWriterModel.LiveValues_BaseObjectModel template = null, DummyArgument dummy = null) : base(template)
			{
				// Live values are copied only where the template has them. Without a template all
				// stay null.
				if (template != null)
				{
                    if (template.MajorVersion != null)
                    {
                        MajorVersion = new BaseDataVariableModel<uint>(template.MajorVersion);
                    }
                    if (template.MessageSequenceNumber != null)
                    {
                        MessageSequenceNumber = new BaseDataVariableModel<ushort>(template.MessageSequenceNumber);
                    }
                    if (template.MinorVersion != null)
                    {
                        MinorVersion = new BaseDataVariableModel<uint>(template.MinorVersion);
                    }
                    if (template.StatusCode != null)
                    {
                        StatusCode = new BaseDataVariableModel<StatusCode>(template.StatusCode);
                    }
				}
			}
			#endregion

			#region 'MajorVersion' Property

            /// <summary>
            /// An instance declaration for the 'MajorVersion' variable.
            /// </summary>
            [UaInstanceDeclaration]
			public BaseDataVariableModel<uint> MajorVersion { get; set; }
			#endregion

			#region 'MessageSequenceNumber' Property

            /// <summary>
            /// An instance declaration for the 'MessageSequenceNumber' variable.
            /// </summary>
            [UaInstanceDeclaration]
			public BaseDataVariableModel<ushort> MessageSequenceNumber { get; set; }
			#endregion

			#region 'MinorVersion' Property

            /// <summary>
            /// An instance declaration for the 'MinorVersion' variable.
            /// </summary>
            [UaInstanceDeclaration]
			public BaseDataVariableModel<uint> MinorVersion { get; set; }
			#endregion

			#region 'StatusCode' Property

            /// <summary>
            /// An instance declaration for the 'StatusCode' variable.
            /// </summary>
            [UaInstanceDeclaration]
			public BaseDataVariableModel<StatusCode> StatusCode { get; set; }
			#endregion
		}
		#endregion
	}
}
