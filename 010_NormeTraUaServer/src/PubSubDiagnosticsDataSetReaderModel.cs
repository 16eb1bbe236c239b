using NormeTra.UaBase;

namespace NormeTra.UaServer
{
	/// <summary>
	/// A PubSubDiagnosticsType for a DataSetReader.
    /// http://opcfoundation.org/UA/i=20027
	/// </summary>
	[UaTypeDefinition(NodeId = 20027, NamespaceUri = Namespaces.OpcUa)]
	public class PubSubDiagnosticsDataSetReaderModel : PubSubDiagnosticsModel
    {
        /// <summary>
        /// Resets the DataSetReader counters.
        /// </summary>
        public override StatusCode Reset(RequestContext context, PubSubDiagnosticsModel model)
        {
            // The reader's own counters are cleared before the base call, which then clears the
            // shared state counters and both totals, so every counter of this reader is cleared by
            // the time Reset returns.
            Counters.FailedDataSetMessages.Reset(false);
            // DecryptionErrors is optional and stays null unless a template supplied one, so the
            // null-conditional call skips it rather than throwing.
            Counters.DecryptionErrors?.Reset(false);
            return base.Reset(context, model);
        }

        /// <summary>
        /// Adds this reader's error counters on top of the shared state and additional error
        /// counters, so TotalError covers every error counter this reader owns.
        /// </summary>
        internal override uint CollectTotalError()
        {
            // The base sum already holds StateError plus every additional counter classified as
            // Error.
            var tmp = base.CollectTotalError();
            // A missing DecryptionErrors counter adds 0. For example, a base sum of 2, no
            // DecryptionErrors and 5 FailedDataSetMessages gives 7.
            return tmp + (Counters.DecryptionErrors?.Value ?? 0) + Counters.FailedDataSetMessages.Value; 
        }

        #region Constructors
        /// <summary>
        /// Initializes the object with the specified values.
        /// </summary>
        public PubSubDiagnosticsDataSetReaderModel() : this(null) { }

        /// <summary>
        /// Initializes the object with the specified template.
        /// </summary>
        public PubSubDiagnosticsDataSetReaderModel(PubSubDiagnosticsDataSetReaderModel template, DummyArgument dummy = null) : base(template)
		{
			// The base constructor has already filled Counters and LiveValues with base-typed
			// objects. Both are replaced here with the reader-specific types so that the casting
			// getters below succeed.
			if (template == null)
			{
				// Only FailedDataSetMessages is created here. DecryptionErrors and all live values
				// stay null until assigned.
				Counters = new global::NormeTra.UaServer.PubSubDiagnosticsDataSetReaderModel.Counters_BaseObjectModel();
				LiveValues = new global::NormeTra.UaServer.PubSubDiagnosticsDataSetReaderModel.LiveValues_BaseObjectModel();
				return;
			}
            // The copy follows the template's shape: optional members are copied only if the
            // template had them.
            Counters = new global::NormeTra.UaServer.PubSubDiagnosticsDataSetReaderModel.Counters_BaseObjectModel(template.Counters);
            LiveValues = new global::NormeTra.UaServer.PubSubDiagnosticsDataSetReaderModel.LiveValues_BaseObjectModel(template.LiveValues);
		}
		#endregion
		
		#region 'Counters' Property

        /// <summary>
        /// An instance declaration for the 'Counters' property.
        /// </summary>
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public new PubSubDiagnosticsDataSetReaderModel.Counters_BaseObjectModel Counters
        {
            // The cast requires base.Counters to hold the reader-specific type. The constructors
            // ensure this, but an assignment through the base property could break it.
            get { return (PubSubDiagnosticsDataSetReaderModel.Counters_BaseObjectModel)base.Counters; }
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
            public Counters_BaseObjectModel(PubSubDiagnosticsDataSetReaderModel.Counters_BaseObjectModel template = null, DummyArgument dummy = null) : base(template)
			{
                // With no template, only the mandatory FailedDataSetMessages counter exists.
                // DecryptionErrors is left null, so Reset and CollectTotalError must treat it as
                // optional.
                if (template == null)
				{
					FailedDataSetMessages = new PubSubDiagnosticsCounterModel();
					return;
				}
                // A null DecryptionErrors in the template stays null in the copy instead of
                // becoming a new zero counter.
                if (template.DecryptionErrors != null)
                {
                    DecryptionErrors = new PubSubDiagnosticsCounterModel(template.DecryptionErrors);
                }
                // Each copy gets its own counter instance, so the template and the copy do not
                // share counter objects.
                FailedDataSetMessages = new PubSubDiagnosticsCounterModel(template.FailedDataSetMessages);
			}
			#endregion

			#region 'DecryptionErrors' Property

            /// <summary>
            /// An instance declaration for the 'DecryptionErrors' property.
            /// </summary>
            [UaInstanceDeclaration]
			public PubSubDiagnosticsCounterModel DecryptionErrors { get; set; }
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
        public new PubSubDiagnosticsDataSetReaderModel.LiveValues_BaseObjectModel LiveValues
        {
            // The cast requires base.LiveValues to hold the reader-specific type, which both
            // constructors set.
            get { return (PubSubDiagnosticsDataSetReaderModel.LiveValues_BaseObjectModel)base.LiveValues; }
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
            public LiveValues_BaseObjectModel(PubSubDiagnosticsDataSetReaderModel.LiveValues_BaseObjectModel template = null, DummyArgument dummy = null) : base(template)
			{
				// Without a template every live value stays null. With one, only the values
				// present in the template are copied, so callers must null-check each live value.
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
                    if (template.SecurityTokenID != null)
                    {
                        SecurityTokenID = new BaseDataVariableModel<uint>(template.SecurityTokenID);
                    }
                    if (template.StatusCode != null)
                    {
                        StatusCode = new BaseDataVariableModel<StatusCode>(template.StatusCode);
                    }
                    if (template.TimeToNextTokenID != null)
                    {
                        TimeToNextTokenID = new BaseDataVariableModel<double>(template.TimeToNextTokenID);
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

			#region 'SecurityTokenID' Property

            /// <summary>
            /// An instance declaration for the 'SecurityTokenID' variable.
            /// </summary>
            [UaInstanceDeclaration]
			public BaseDataVariableModel<uint> SecurityTokenID { get; set; }
			#endregion

			#region 'StatusCode' Property

            /// <summary>
            /// An instance declaration for the 'StatusCode' variable.
            /// </summary>
            [UaInstanceDeclaration]
			public BaseDataVariableModel<StatusCode> StatusCode { get; set; }
			#endregion

			#region 'TimeToNextTokenID' Property

            /// <summary>
            /// An instance declaration for the 'TimeToNextTokenID' variable.
            /// </summary>
            [UaInstanceDeclaration]
			public BaseDataVariableModel<double> TimeToNextTokenID { get; set; }
			#endregion
		}
		#endregion
    }
}
