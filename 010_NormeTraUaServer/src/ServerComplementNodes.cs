using System.Collections.Generic;
using System.Threading.Tasks;
using NormeTra.UaBase;

namespace NormeTra.UaServer
{
    #region AnalogItemModel Class
    #if (!OPCUA_EXCLUDE_AnalogItemModel)
    /// <summary>
    /// A analog item that may be read, written and forwarded.
    /// </summary>
    [System.Diagnostics.DebuggerDisplay("{Value}")]
    public class AnalogItemModel<T> : AnalogItemModel
    {
        #region Constructors
        /// <summary>
        /// Initializes the instance.
        /// </summary>
        public AnalogItemModel() : this(null)
        {
        }

        /// <summary>
        /// Initializes the instance with a template.
        /// </summary>
        /// <param name="template">Default value for the node.</param>
        public AnalogItemModel(AnalogItemModel<T> template) : base(template)
        {
            if (template != null)
            {
                Value = template.Value;
            }
        }
        #endregion

        #region Public Properties

        /// <summary>
        /// Gets or sets the DataValue of the Item.
        /// </summary>
        /// <value>The DataValue of the Item.</value>
        [UaInstanceDeclaration(IsValue = true, NamespaceUri = "http://opcfoundation.org/UA/")]
        public new T Value
        {
            get { return (T)(base.Value ?? default(T)); } 
            set { base.Value = value; } 
        }

        #endregion
    }
#endif
    #endregion

    #region AnalogUnitModel Class
    #if (!OPCUA_EXCLUDE_AnalogUnitModel)
    /// <summary>
    /// A node that represents analog measurement with unit.
    /// </summary>
    [System.Diagnostics.DebuggerDisplay("{Value} {EngineeringUnits}")]
    public class AnalogUnitModel<T> : AnalogUnitModel
    {
        #region Constructors
        /// <summary>
        /// Initializes the instance.
        /// </summary>
        public AnalogUnitModel() : this(null)
        {
        }

        /// <summary>
        /// Initializes the instance with a template.
        /// </summary>
        /// <param name="template">Default value for the node.</param>
        public AnalogUnitModel(AnalogUnitModel<T> template) : base(template)
        {
            if (template != null)
            {
                Value = template.Value;
            }
        }
        #endregion

        #region Public Properties

        /// <summary>
        /// Gets or sets the DataValue of the Item.
        /// </summary>
        /// <value>The DataValue of the Item.</value>
        [UaInstanceDeclaration(IsValue = true, NamespaceUri = "http://opcfoundation.org/UA/")]
        public new T Value
        {
            get { return (T)(base.Value ?? default(T)); } 
            set { base.Value = value; } 
        }

        #endregion
    }
#endif
    #endregion

    #region TwoStateVariableModel Class
    #if (!OPCUA_EXCLUDE_TwoStateVariableModel)
    /// <summary>
    /// Stores an instance of the TwoStateVariableType VariableType.
    /// </summary>
    [System.Diagnostics.DebuggerDisplay("{Id}; {Value}")]
    [UaTypeDefinition(NodeId = VariableTypes.TwoStateVariableType, NamespaceUri = "http://opcfoundation.org/UA/")]
    public class TwoStateVariableModel : StateVariableModel
    {
        #region Constructors

        /// <summary>
        /// Initializes the instance.
        /// </summary>
        public TwoStateVariableModel() : this(null, null)
        {
        }

        /// <summary>
        /// Initializes the instance with a template.
        /// </summary>
        /// <param name="template">Default values for the node.</param>
        /// <param name="dummy"></param>
        public TwoStateVariableModel(TwoStateVariableModel template, DummyArgument dummy = null) : base(template)
        {
            if (template != null)
            {
                if (template.EffectiveTransitionTime != null)
                {
                    EffectiveTransitionTime = template.EffectiveTransitionTime;
                }

                if (template.FalseState != null)
                {
                    FalseState = template.FalseState.Clone() as NormeTra.UaBase.LocalizedText;
                }

                Id = template.Id;

                if (template.TransitionTime != null)
                {
                    TransitionTime = template.TransitionTime;
                }

                if (template.TrueState != null)
                {
                    TrueState = template.TrueState.Clone() as NormeTra.UaBase.LocalizedText;
                }
            }
        }
        #endregion

        #region Public Properties

        /// <summary>
        /// The effective transition time for the source accounting for transition process delays.
        /// </summary>
        [UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
        public System.DateTime? EffectiveTransitionTime
        {
            get { return m_EffectiveTransitionTime; }
            set { SetField(ref m_EffectiveTransitionTime, value, "EffectiveTransitionTime"); }
        }

        /// <summary>
        /// A user-friendly name for the FALSE state of the TwoStateVariable.
        /// </summary>
        [UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
        public NormeTra.UaBase.LocalizedText FalseState
        {
            get { return m_FalseState; }
            set { SetField(ref m_FalseState, value, "FalseState"); }
        }

        /// <summary>
        /// The current state as a boolean value.
        /// </summary>
        [UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
        public new bool Id
        {
            get { return (bool?)base.Id ?? default(bool); }
            set { base.Id = value; } 
        }

        /// <summary>
        /// The time of the last StateChangedEvent.
        /// </summary>
        [UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
        public System.DateTime? TransitionTime
        {
            get { return m_TransitionTime; }
            set { SetField(ref m_TransitionTime, value, "TransitionTime"); }
        }

        /// <summary>
        /// A user-friendly name for the TRUE state of the TwoStateVariable.
        /// </summary>
        [UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
        public NormeTra.UaBase.LocalizedText TrueState
        {
            get { return m_TrueState; }
            set { SetField(ref m_TrueState, value, "TrueState"); }
        }
        #endregion

        #region Private Variables
        private System.DateTime? m_EffectiveTransitionTime = null;
        private NormeTra.UaBase.LocalizedText m_FalseState = null;
        private System.DateTime? m_TransitionTime = null;
        private NormeTra.UaBase.LocalizedText m_TrueState = null;
        #endregion

    }
    #endif
    #endregion

    #region CertificateGroupModel Class
    #if (!OPCUA_EXCLUDE_CertificateGroupModel)
    /// <summary>
    /// A container for the trust lists used by a server.
    /// </summary>
    [UaTypeDefinition(NodeId = ObjectTypes.CertificateGroupType, NamespaceUri = "http://opcfoundation.org/UA/")]
    public class CertificateGroupModel : BaseObjectModel, IMethodDispatcher
    {
        #region Public Properties

        /// <summary>
        /// Gets or sets the certificate group that the model belongs to.
        /// </summary>
        /// <value>The certificate group that the model belongs to.</value>
        public CertificateGroup Group { get; set; }
        #endregion

        #region Public Methods

        /// <summary>
        /// Initializes the instance.
        /// </summary>
        public CertificateGroupModel() : this(null, null)
        {
        }

        /// <summary>
        /// Initializes the instance with a template.
        /// </summary>
        /// <param name="template">Default values for the node.</param>
        /// <param name="dummy"></param>
        public CertificateGroupModel(CertificateGroupModel template, DummyArgument dummy = null) : base(template)
        {
            if (template == null)
            {
                TrustList = new TrustListModel();
                return;
            }

            if (template.CertificateExpired != null)
            {
                CertificateExpired = new CertificateExpirationAlarmModel(template.CertificateExpired);
            }

            CertificateTypes = template.CertificateTypes == null ? null : template.CertificateTypes.Clone() as NodeId[];
            TrustList = new TrustListModel(template.TrustList);

            if (template.TrustListOutOfDate != null)
            {
                TrustListOutOfDate = new TrustListOutOfDateAlarmModel(template.TrustListOutOfDate);
            }
        }
        #endregion

        #region Public Properties

        /// <summary>
        /// A alarm indicating that a certificate is about to expire.
        /// </summary>
        [UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
        public CertificateExpirationAlarmModel CertificateExpired { get; set; }
        
        /// <summary>
        /// The certificate formats supported by the group.
        /// </summary>
        [UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
        public NodeId[] CertificateTypes 
        { 
            get { return m_CertificateTypes; }
            set { SetField(ref m_CertificateTypes, value, "CertificateTypes"); }
        }

        /// <summary>
        /// A list of trusted certificates and CRLs.
        /// </summary>
        [UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
        public TrustListModel TrustList { get; set; }
        
        /// <summary>
        /// A alarm indicating that a trust list is out of date.
        /// </summary>
        [UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
        public TrustListOutOfDateAlarmModel TrustListOutOfDate { get; set; }
        #endregion
        #region Private Variables
        private NodeId[] m_CertificateTypes = null;
        #endregion

        #region IMethodDispatcher Implementation
        /// <summary>
        /// Returns to the method dispatcher to use for method calls to this object.
        /// </summary>
        /// <param name="context">The context for the request.</param>
        /// <param name="objectId">The method declaration NodeId.</param>
        /// <param name="methodId">The method NodeId.</param>
        /// <returns>
        /// The method dispatcher. Null if no method found.
        /// </returns>
        public virtual NormeTra.UaServer.CallMethodEventHandler GetMethodDispatcher(NormeTra.UaServer.RequestContext context, NodeId objectId, NodeId methodId)
        {
            return new NormeTra.UaServer.CallMethodEventHandler(DispatchMethod);
        }

        /// <summary>
        /// Returns to the asynchronous method dispatcher to use for method calls to this object.
        /// </summary>
        /// <param name="context">The context for the request.</param>
        /// <param name="objectId">The method declaration NodeId.</param>
        /// <param name="methodId">The method NodeId.</param>
        /// <returns>
        /// The asynchronous method dispatcher. Null if no method found.
        /// </returns>
        public virtual CallAsyncMethodEventHandler GetAsyncMethodDispatcher(NormeTra.UaServer.RequestContext context, NodeId objectId, NodeId methodId)
        {
            return new CallAsyncMethodEventHandler(DispatchMethodAsync);
        }

        /// <summary>
        /// Calls a synchronous method defined by the object.
        /// </summary>
        /// <remarks>
        /// The attributes needed to process the method call were validated by the caller. The outputs passed back in the 
        /// arrays still need to be validated by the caller before being returned to the client. Any sanity checks on the
        /// correctness of the inputs must be performed by the method.
        /// </remarks>
        /// <param name="context">The context for the request.</param>
        /// <param name="methodHandle">The method handle.</param>
        /// <param name="inputArguments">The input arguments.</param>
        /// <param name="inputArgumentResults">The results for the input arguments .</param>
        /// <param name="outputArguments">The output arguments.</param>
        /// <returns>Any error.</returns>
        public virtual NormeTra.UaBase.StatusCode DispatchMethod(
            NormeTra.UaServer.RequestContext context,
            NormeTra.UaServer.MethodHandle methodHandle,
            IList<NormeTra.UaBase.Variant> inputArguments,
            List<NormeTra.UaBase.StatusCode> inputArgumentResults,
            List<NormeTra.UaBase.Variant> outputArguments)
        {
            ICertificateGroupMethods methods = CertificateGroupMethods ?? this as ICertificateGroupMethods;
                    
            if (methods == null)
            {
                return StatusCodes.BadUserAccessDenied;
            }

            if (methodHandle.MethodDeclarationId == MethodIds.CertificateGroupType_GetRejectedList)
            {
                byte[][] Certificates;
                StatusCode error = methods.GetRejectedList(context, this, out Certificates);
                if (error.IsGood())
                {
                    outputArguments[0] = new Variant(Certificates);
                }
                return error;
            }

            return StatusCodes.BadMethodInvalid;
        }

        /// <summary>
        /// Gets or sets the method node manager.
        /// </summary>
        /// <value>The method node manager.</value>
        public ICertificateGroupMethods CertificateGroupMethods { get; set; }

        /// <summary>
        /// Gets or sets the asynchronous method node manager.
        /// </summary>
        /// <value>The asynchronous method node manager.</value>
        public ICertificateGroupAsyncMethods CertificateGroupAsyncMethods { get; set; }

        /// <summary>
        /// Calls an asynchronous method defined by the object.
        /// </summary>
        /// <remarks>
        /// The attributes needed to process the method call were validated by the caller. The outputs passed back in the 
        /// arrays still need to be validated by the caller before being returned to the client. Any sanity checks on the
        /// correctness of the inputs must be performed by the method.
        /// </remarks>
        /// <param name="context">The context for the request.</param>
        /// <param name="methodHandle">The method handle.</param>
        /// <param name="inputArguments">The input arguments.</param>
        /// <returns>The results of the method call.</returns>
        public virtual async Task<NormeTra.UaBase.CallMethodResult> DispatchMethodAsync(NormeTra.UaServer.RequestContext context, NormeTra.UaServer.MethodHandle methodHandle, IList<NormeTra.UaBase.Variant> inputArguments)
        {
            ICertificateGroupAsyncMethods methods = CertificateGroupAsyncMethods ?? this as ICertificateGroupAsyncMethods;

            StatusCodeCollection inputArgumentResults = new StatusCodeCollection();
            VariantCollection outputArguments = new VariantCollection();

            StatusCode error;

            if (methods == null)
            {
                error = StatusCodes.BadNotImplemented;
            }
            else if (methodHandle.MethodDeclarationId == MethodIds.CertificateGroupType_GetRejectedList)
            {
                GetRejectedListAsyncResult result = await methods.GetRejectedListAsync(context, this, context.CancellationToken).ConfigureAwait(false);
                error = result.StatusCode;
                if (error.IsGood())
                {
                    outputArguments.Add(new Variant(result.Certificates));
                }
            }
            else
            {
                error = StatusCodes.BadMethodInvalid;
            }

            return new CallMethodResult() { 
                StatusCode = error, 
                InputArgumentResults = inputArgumentResults, 
                OutputArguments = outputArguments 
            };
        }
        #endregion

        #region Public Types
        /// <summary>
        /// Stores the result of an asynchronous GetRejectedList call.
        /// </summary>
        public struct GetRejectedListAsyncResult
        {
            /// <summary>
            /// The status code for the call.
            /// </summary>
            public StatusCode StatusCode;

            /// <summary>
            /// The set of rejected certificates.
            /// </summary>
            public byte[][] Certificates;
        }
        #endregion
    }
    #endif
    #endregion
}
