using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Linq;
using System.Threading.Tasks;
using NormeTra.UaBase;

namespace NormeTra.UaServer
{
	/// <summary>
	/// The type for objects that contain the diagnostics counters of a PubSub object.
    /// http://opcfoundation.org/UA/i=19677
	/// </summary>
	[UaTypeDefinition(NodeId = 19677, NamespaceUri = Namespaces.OpcUa)]
	public class PubSubDiagnosticsModel : BaseObjectModel, IPubSubDiagnosticsMethods, IMethodDispatcher
    {
        /// <summary>
        /// Resets a PubSubDiagnostic's counters.
        /// </summary>
        public virtual StatusCode Reset(RequestContext context, PubSubDiagnosticsModel model)
        {
            // The individual counters are cleared with a false flag, and the two totals below with
            // a true flag. Subclass overrides clear their own counters before calling this method,
            // so the totals are cleared last.
            Counters.StateError.Reset(false);
            Counters.StateDisabledByMethod.Reset(false);
            Counters.StateOperationalByMethod.Reset(false);
            Counters.StateOperationalByParent.Reset(false);
            Counters.StateOperationalFromError.Reset(false);
            Counters.StatePausedByParent.Reset(false);
            // The additional counters added through Counters.Add are cleared here too, then the totals.
            foreach (var counter in Counters) counter.Reset(false);
            TotalError.Reset(true);
            TotalInformation.Reset(true);
            // This always returns Good. Failures in Reset surface only as exceptions.
            return StatusCodes.Good;
        }

        /// <summary>
        /// Error total: StateError plus every additional counter classified as Error. Subclasses
        /// add their own error counters on top.
        /// </summary>
        internal virtual uint CollectTotalError()
        {
            return Counters.StateError.Value + Counters.SumOfAdditionalCounters(PubSubDiagnosticsCounterClassification.Error);
        }

        /// <summary>
        /// Information total: the five state-change counters plus additional counters classified as
        /// Information. For example, 1+0+2+0+1 plus additional counters worth 3 gives 7.
        /// </summary>
        internal virtual uint CollectTotalInformation()
        {
            return Counters.StateDisabledByMethod.Value + Counters.StateOperationalByMethod.Value
                + Counters.StateOperationalByParent.Value + Counters.StateOperationalFromError.Value 
                + Counters.StatePausedByParent.Value + Counters.SumOfAdditionalCounters(PubSubDiagnosticsCounterClassification.Information);
        }

        /// <summary>
        /// Totals are recomputed from the counters rather than incremented, so this must run after
        /// a counter changes for TotalError and TotalInformation to reflect it. The virtual
        /// collectors include the subclass counters.
        /// </summary>
        internal void UpdateTotalCounters()
        {
            TotalError.SetRawCounterValue(CollectTotalError());
            TotalInformation.SetRawCounterValue(CollectTotalInformation());
        }

        #region Constructors
        /// <summary>
        /// Initializes the object with the specified values.
        /// </summary>
        public PubSubDiagnosticsModel() : this(null) { }

        /// <summary>
        /// Initializes the object with the specified template.
        /// </summary>
        public PubSubDiagnosticsModel(PubSubDiagnosticsModel template, DummyArgument dummy = null) : base(template)
		{
            // With no template, every mandatory member is created fresh. DiagnosticsLevel and
            // SubError keep their default values.
            if (template == null)
			{
				Counters = new PubSubDiagnosticsModel.Counters_BaseObjectModel();
				LiveValues = new BaseObjectModel();
                TotalError = new PubSubDiagnosticsCounterModel();
                TotalInformation = new PubSubDiagnosticsCounterModel();
				return;
			}
            // DiagnosticsLevel and SubError are value copies, while the counters and live values
            // get new instances built from the template.
            Counters = new PubSubDiagnosticsModel.Counters_BaseObjectModel(template.Counters);
            DiagnosticsLevel = template.DiagnosticsLevel;
            LiveValues = new BaseObjectModel(template.LiveValues);
            SubError = template.SubError;
            TotalError = new PubSubDiagnosticsCounterModel(template.TotalError);
            TotalInformation = new PubSubDiagnosticsCounterModel(template.TotalInformation);
		}
		#endregion

		#region 'Counters' Property

        /// <summary>
        /// An instance declaration for the 'Counters' property.
        /// </summary>
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public PubSubDiagnosticsModel.Counters_BaseObjectModel Counters { get; set; }

        /// <summary>
        /// The object model for the Counters instance declaration.
        /// </summary>
        public class Counters_BaseObjectModel : BaseObjectModel, INotifyCollectionChanged, IEnumerable<PubSubDiagnosticsCounterModel>
        {
            #region Collection-related properties and methods

            /// <summary>
            /// These are counters beyond the declared ones. They enter the totals only through
            /// their Classification.
            /// </summary>
            private readonly List<PubSubDiagnosticsCounterModel> m_additionalCounters = new List<PubSubDiagnosticsCounterModel>();
            public event NotifyCollectionChangedEventHandler CollectionChanged;
            /// <summary>
            /// Add raises CollectionChanged so that listeners can react to the new counter. Adding
            /// does not update the totals; UpdateTotalCounters must be called for that.
            /// </summary>
            internal void Add(PubSubDiagnosticsCounterModel model)
            {
                m_additionalCounters.Add(model);
                CollectionChanged?.Invoke(this, new NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Add, model));
            }

            /// <summary>
            /// Counters with any other classification are ignored, and an empty list sums to 0.
            /// </summary>
            internal uint SumOfAdditionalCounters(PubSubDiagnosticsCounterClassification classification)
            { 
                // Each value is widened to long before summing, so the Sum itself cannot overflow.
                // The cast back to uint keeps only the low 32 bits: 3,000,000,000 + 3,000,000,000
                // becomes 1,705,032,704.
                return (uint)m_additionalCounters.Where(c => c.Classification == classification).Select(c => (long)c.Value).Sum();
            }

            /// <summary>
            /// Enumeration yields only the additional counters, not the declared State counters.
            /// </summary>
            public IEnumerator<PubSubDiagnosticsCounterModel> GetEnumerator() => ((IEnumerable<PubSubDiagnosticsCounterModel>)m_additionalCounters).GetEnumerator();
            IEnumerator IEnumerable.GetEnumerator() => ((IEnumerable)m_additionalCounters).GetEnumerator();
            #endregion

            #region Constructors

            /// <summary>
            /// Initializes the object with the specified values.
            /// </summary>
            public Counters_BaseObjectModel(PubSubDiagnosticsModel.Counters_BaseObjectModel template = null, DummyArgument dummy = null) : base(template)
			{
                // All six state counters are created, so Reset and the collectors can use them
                // without null checks.
                if (template == null)
				{
					StateDisabledByMethod = new PubSubDiagnosticsCounterModel();
					StateError = new PubSubDiagnosticsCounterModel();
					StateOperationalByMethod = new PubSubDiagnosticsCounterModel();
					StateOperationalByParent = new PubSubDiagnosticsCounterModel();
					StateOperationalFromError = new PubSubDiagnosticsCounterModel();
					StatePausedByParent = new PubSubDiagnosticsCounterModel();
					return;
				}
                // Each counter is copied into a new instance. The template's additional counters
                // list is not copied.
                StateDisabledByMethod = new PubSubDiagnosticsCounterModel(template.StateDisabledByMethod);
                StateError = new PubSubDiagnosticsCounterModel(template.StateError);
                StateOperationalByMethod = new PubSubDiagnosticsCounterModel(template.StateOperationalByMethod);
                StateOperationalByParent = new PubSubDiagnosticsCounterModel(template.StateOperationalByParent);
                StateOperationalFromError = new PubSubDiagnosticsCounterModel(template.StateOperationalFromError);
                StatePausedByParent = new PubSubDiagnosticsCounterModel(template.StatePausedByParent);
			}
			#endregion

			#region 'StateDisabledByMethod' Property

            /// <summary>
            /// An instance declaration for the 'StateDisabledByMethod' property.
            /// </summary>
            [UaInstanceDeclaration]
			public PubSubDiagnosticsCounterModel StateDisabledByMethod { get; set; }
			#endregion

			#region 'StateError' Property

            /// <summary>
            /// An instance declaration for the 'StateError' property.
            /// </summary>
            [UaInstanceDeclaration]
			public PubSubDiagnosticsCounterModel StateError { get; set; }
			#endregion

			#region 'StateOperationalByMethod' Property

            /// <summary>
            /// An instance declaration for the 'StateOperationalByMethod' property.
            /// </summary>
            [UaInstanceDeclaration]
			public PubSubDiagnosticsCounterModel StateOperationalByMethod { get; set; }
			#endregion

			#region 'StateOperationalByParent' Property

            /// <summary>
            /// An instance declaration for the 'StateOperationalByParent' property.
            /// </summary>
            [UaInstanceDeclaration]
			public PubSubDiagnosticsCounterModel StateOperationalByParent { get; set; }
			#endregion

			#region 'StateOperationalFromError' Property

            /// <summary>
            /// An instance declaration for the 'StateOperationalFromError' property.
            /// </summary>
            [UaInstanceDeclaration]
			public PubSubDiagnosticsCounterModel StateOperationalFromError { get; set; }
			#endregion

			#region 'StatePausedByParent' Property

            /// <summary>
            /// An instance declaration for the 'StatePausedByParent' property.
            /// </summary>
            [UaInstanceDeclaration]
			public PubSubDiagnosticsCounterModel StatePausedByParent { get; set; }
			#endregion
		}
		#endregion
		
		#region 'DiagnosticsLevel' Property
        private DiagnosticsLevel m_DiagnosticsLevel;

        /// <summary>
        /// An instance declaration for the 'DiagnosticsLevel' property.
        /// </summary>
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public DiagnosticsLevel DiagnosticsLevel
        {
            get { return m_DiagnosticsLevel; }
            // SetField is given the property name, so the change can be reported under that name.
            set { SetField(ref m_DiagnosticsLevel, value, "DiagnosticsLevel"); }
        }
        #endregion

		#region 'LiveValues' Property

        /// <summary>
        /// An instance declaration for the 'LiveValues' property.
        /// </summary>
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public BaseObjectModel LiveValues { get; set; }
        #endregion

		#region 'SubError' Property
        private bool m_SubError;

        /// <summary>
        /// An instance declaration for the 'SubError' property.
        /// </summary>
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public bool SubError
        {
            get { return m_SubError; }
            // This setter follows the same SetField pattern as DiagnosticsLevel.
            set { SetField(ref m_SubError, value, "SubError"); }
        }
        #endregion

		#region 'TotalError' Property

        /// <summary>
        /// An instance declaration for the 'TotalError' property.
        /// </summary>
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public PubSubDiagnosticsCounterModel TotalError { get; set; }
        #endregion

		#region 'TotalInformation' Property

        /// <summary>
        /// An instance declaration for the 'TotalInformation' property.
        /// </summary>
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public PubSubDiagnosticsCounterModel TotalInformation { get; set; }
        #endregion

        #region IMethodDispatcher Members

        /// <summary>
        /// Returns the synchronous event handler to use when a call request is received for a method belonging to this type.
        /// </summary>
        public virtual CallMethodEventHandler GetMethodDispatcher(RequestContext context, NodeId objectId, NodeId methodId)
        {
            // The same dispatcher is returned for every object and method; DispatchMethod selects
            // the method by its declaration id.
            return DispatchMethod;
        }

        /// <summary>
        /// Returns the asynchronous event handler to use when a call request is received for a method belonging to this type.
        /// </summary>
        public virtual CallAsyncMethodEventHandler GetAsyncMethodDispatcher(RequestContext context, NodeId objectId, NodeId methodId)
        {
            return DispatchMethodAsync;
        }

        /// <summary>
        /// Called when a synchronous method call request is received for a method that belongs to the type.
        /// </summary>
        public virtual StatusCode DispatchMethod(
            RequestContext context,
            MethodHandle methodHandle,
            IList<Variant> inputArguments,
            List<StatusCode> inputArgumentResults,
            List<Variant> outputArguments)
        {
            // An assigned PubSubDiagnosticsMethods handler takes precedence; otherwise this
            // object's own Reset handles the call.
            IPubSubDiagnosticsMethods service = PubSubDiagnosticsMethods ?? this;

            if (service == null) return StatusCodes.BadUserAccessDenied;

            #region PubSubDiagnosticsType.Reset

            // Matching is done on the method declaration id, so Reset is found on every instance
            // of the type.
            if (methodHandle.MethodDeclarationId == MethodIds.PubSubDiagnosticsType_Reset)
            {
                // The model passed to the handler is always this object, whichever service handles
                // the call.
                var nodeError = service.Reset(context, this);
                return nodeError;
            }
            #endregion

            // Any other method on this type is rejected.
            return StatusCodes.BadMethodInvalid;
        }

        /// <summary>
        /// Gets or sets the IPubSubDiagnosticsMethods instance that actually handles the method calls.
        /// </summary>
        public IPubSubDiagnosticsMethods PubSubDiagnosticsMethods { get; set; }

        /// <summary>
        /// Gets or sets the IPubSubDiagnosticsAsyncMethods instance that actually handles the method calls.
        /// </summary>
        public IPubSubDiagnosticsAsyncMethods PubSubDiagnosticsAsyncMethods { get; set; }
        
        /// <summary>
        /// Called when an asynchronous method call request is received for a method that belongs to this type.
        /// </summary>
        public virtual async Task<CallMethodResult> DispatchMethodAsync(RequestContext context, MethodHandle methodHandle, IList<Variant> inputArguments)
        {

            // determine the service used to handle the call (use the object defined service or this object as a fallback).
            IPubSubDiagnosticsAsyncMethods service = PubSubDiagnosticsAsyncMethods ?? this as IPubSubDiagnosticsAsyncMethods;

            // Reset has no arguments, so both collections are returned empty.
            var inputArgumentResults = new StatusCodeCollection();
            var outputArguments = new VariantCollection();

            StatusCode result;

            // This base class does not implement the async interface itself. Without an assigned
            // PubSubDiagnosticsAsyncMethods, or a subclass that implements it, every async call
            // returns BadNotImplemented.
            if (service == null) result = StatusCodes.BadNotImplemented;

            #region PubSubDiagnosticsType.Reset
            else if (methodHandle.MethodDeclarationId == MethodIds.PubSubDiagnosticsType_Reset)
            {
                // The request's cancellation token is passed on to the handler.
                // ConfigureAwait(false) avoids resuming on the caller's context.
                result = await service.ResetAsync(context, this, context.CancellationToken).ConfigureAwait(false);
            }
            #endregion

            else  result = StatusCodes.BadMethodInvalid;

            // return results.
            return new CallMethodResult() { StatusCode = result, InputArgumentResults = inputArgumentResults, OutputArguments = outputArguments };
        }
        #endregion
    }
}
