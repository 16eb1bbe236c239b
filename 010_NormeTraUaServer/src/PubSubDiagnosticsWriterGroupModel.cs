using System;
using System.Diagnostics.CodeAnalysis;
using NormeTra.UaBase;

namespace NormeTra.UaServer
{
    #region PubSubDiagnosticsWriterGroupModel Class
    #if (!OPCUA_EXCLUDE_PubSubDiagnosticsWriterGroupModel)
    /// <summary>
    /// An in-memory representation of the PubSubDiagnosticsWriterGroupType ObjectType.
    /// </summary>
    [UaTypeDefinition(NodeId = 19834, NamespaceUri = "http://opcfoundation.org/UA/")]
    [SuppressMessage("Microsoft.Naming", "CA1724:TypeNamesShouldNotMatchNamespaces", Justification = "Need to use type name from design.")]
    public class PubSubDiagnosticsWriterGroupModel : PubSubDiagnosticsModel
    {
        #region Public Methods

        /// <summary>
        /// Resets all counters and values.
        /// </summary>
        public override StatusCode Reset(RequestContext context, PubSubDiagnosticsModel model)
        {
            // Reset own counters
            Counters.SentNetworkMessages.Reset(false);
            Counters.EncryptionErrors?.Reset(false);
            Counters.FailedTransmissions.Reset(false);

            return base.Reset(context, model);
        }

        /// <summary>
        /// Collects all relevant error counters and calculates the sum.
        /// </summary>
        /// <returns></returns>
        internal override uint CollectTotalError()
        {
            uint total = base.CollectTotalError() + (Counters.EncryptionErrors?.Value ?? 0);

            return total + Counters.FailedTransmissions.Value;
        }

        /// <summary>
        /// Collects all relevant information counters and calculates the sum.
        /// </summary>
        /// <returns></returns>
        internal override uint CollectTotalInformation()
        {
            return base.CollectTotalInformation() + Counters.SentNetworkMessages.Value;
        }
        #endregion

        #region Constructors

        /// <summary>
        /// Initializes the instance.
        /// </summary>
        public PubSubDiagnosticsWriterGroupModel() : this(null)
        {
        }

        /// <summary>
        /// Initializes the instance from a template / copy.
        /// </summary>
        /// <param name="template">The template.</param>
        /// <param name="dummy">A dummy value to avoid constructor ambiguity.</param>
        /// <remarks>
        /// When a template is specified all properties in the template are copied.
        /// If a typical object is being created the template typically contains the default values
        /// for the Object. This includes all of the children which must also be created as objects
        /// and not as references.
        /// </remarks>
        public PubSubDiagnosticsWriterGroupModel(PubSubDiagnosticsWriterGroupModel template, DummyArgument dummy = null) : base(template)
        {
            if (template == null)
            {
                Counters = new Counters_BaseObjectModel();
                LiveValues = new LiveValues_BaseObjectModel();
                return;
            }

            Counters = new Counters_BaseObjectModel(template.Counters);
            LiveValues = new LiveValues_BaseObjectModel(template.LiveValues);
        }
        #endregion

        #region Object Properties

        /// <summary>
        /// The node containing diagnostic counters related to this PubSubDataWriterGroup.
        /// </summary>
        [UaInstanceDeclarationAttribute(NamespaceUri = "http://opcfoundation.org/UA/")]
        public new Counters_BaseObjectModel Counters
        {
            get { return (Counters_BaseObjectModel)base.Counters; }
            set { base.Counters = value; }
        }

        /// <summary>
        /// The node containing live status information about this PubSubGroup.
        /// </summary>
        [UaInstanceDeclarationAttribute(NamespaceUri = "http://opcfoundation.org/UA/")]
        public new LiveValues_BaseObjectModel LiveValues
        {
            get { return (LiveValues_BaseObjectModel)base.LiveValues; }
            set { base.LiveValues = value; }
        }
        #endregion

        #region Counters_BaseObjectModel Class
        #if (!OPCUA_EXCLUDE_Counters_BaseObjectModel)
        /// <summary>
        /// An in memory representation of the Counters_BaseObjectModel.
        /// </summary>
        public class Counters_BaseObjectModel : PubSubDiagnosticsModel.Counters_BaseObjectModel
        {
            #region Constructors

            /// <summary>
            /// Initializes the instance.
            /// </summary>
            public Counters_BaseObjectModel(Counters_BaseObjectModel template = null, DummyArgument dummy = null) : base(template)
            {
                if (template == null)
                {
                    EncryptionErrors = new PubSubDiagnosticsCounterModel();
                    FailedTransmissions = new PubSubDiagnosticsCounterModel();
                    SentNetworkMessages = new PubSubDiagnosticsCounterModel();
                    return;
                }

                EncryptionErrors = new PubSubDiagnosticsCounterModel(template.EncryptionErrors);
                FailedTransmissions = new PubSubDiagnosticsCounterModel(template.FailedTransmissions);
                SentNetworkMessages = new PubSubDiagnosticsCounterModel(template.SentNetworkMessages);
            }
            #endregion

            #region Child Object Properties

            /// <summary>
            /// Gets or sets the EncryptionErrors.
            /// </summary>
            /// <value>The EncryptionErrors.</value>
            [UaInstanceDeclaration]
            public PubSubDiagnosticsCounterModel EncryptionErrors { get; set; }

            /// <summary>
            /// Gets or sets the FailedTransmissions.
            /// </summary>
            /// <value>The FailedTransmissions.</value>
            [UaInstanceDeclaration]
            public PubSubDiagnosticsCounterModel FailedTransmissions { get; set; }

            /// <summary>
            /// Gets or sets the SentNetworkMessages.
            /// </summary>
            /// <value>The SentNetworkMessages.</value>
            [UaInstanceDeclaration]
            public PubSubDiagnosticsCounterModel SentNetworkMessages { get; set; }
            #endregion
        }
        #endif
        #endregion

        #region LiveValues_BaseObjectModel Class
        #if (!OPCUA_EXCLUDE_LiveValues_BaseObjectModel)
        /// <summary>
        /// An in memory representation of the LiveValues_BaseObjectModel.
        /// </summary>
        public class LiveValues_BaseObjectModel : BaseObjectModel
        {
            #region Constructors

            /// <summary>
            /// Initializes the instance.
            /// </summary>
            public LiveValues_BaseObjectModel(LiveValues_BaseObjectModel template = null, DummyArgument dummy = null) : base(template)
            {
                if (template == null)
                {
                    ConfiguredDataSetWriters = new BaseDataVariableModel<ushort>();
                    OperationalDataSetWriters = new BaseDataVariableModel<ushort>();
                    return;
                }

                ConfiguredDataSetWriters = new BaseDataVariableModel<ushort>(template.ConfiguredDataSetWriters);
                OperationalDataSetWriters = new BaseDataVariableModel<ushort>(template.OperationalDataSetWriters);

                if (template.SecurityTokenID != null)
                {
                    SecurityTokenID = new BaseDataVariableModel<uint>(template.SecurityTokenID);
                }

                if (template.TimeToNextTokenID != null)
                {
                    TimeToNextTokenID = new BaseDataVariableModel<double>(template.TimeToNextTokenID);
                }
            }
            #endregion

            #region Child Object Properties

            /// <summary>
            /// Gets or sets the ConfiguredDataSetWriters.
            /// </summary>
            /// <value>The ConfiguredDataSetWriters.</value>
            [UaInstanceDeclaration]
            public BaseDataVariableModel<ushort> ConfiguredDataSetWriters { get; set; }

            /// <summary>
            /// Gets or sets the OperationalDataSetWriters.
            /// </summary>
            /// <value>The OperationalDataSetWriters.</value>
            [UaInstanceDeclaration]
            public BaseDataVariableModel<ushort> OperationalDataSetWriters { get; set; }

            /// <summary>
            /// Gets or sets the SecurityTokenID.
            /// </summary>
            /// <value>The SecurityTokenID.</value>
            [UaInstanceDeclaration]
            public BaseDataVariableModel<uint> SecurityTokenID { get; set; }

            /// <summary>
            /// Gets or sets the TimeToNextTokenID.
            /// </summary>
            /// <value>The TimeToNextTokenID.</value>
            [UaInstanceDeclaration]
            public BaseDataVariableModel<double> TimeToNextTokenID { get; set; }
            #endregion
        }
        #endif
        #endregion
    }
    #endif
    #endregion
}
