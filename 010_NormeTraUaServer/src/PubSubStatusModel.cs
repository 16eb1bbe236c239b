using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics.CodeAnalysis;
using System.Threading;
using System.Threading.Tasks;
using NormeTra.UaBase;

namespace NormeTra.UaServer
{
    /// <summary>
    /// Provides parameter validation functions.
    /// </summary>
    internal static class PubSubParameter
    {
        /// <summary>
        /// Compares two version datatypes, while an empty version (version=0) will always be equal to a non empty one.
        /// </summary>
        internal static bool EqualOrDefault(ConfigurationVersionDataType a, ConfigurationVersionDataType b)
        {
            return a == null || b == null ||
                   (a.MajorVersion == 0 && a.MinorVersion == 0) ||
                   (b.MajorVersion == 0 && b.MinorVersion == 0) ||
                   (EqualOrDefault(a.MajorVersion, b.MajorVersion) && a.MinorVersion == b.MinorVersion);
        }

        /// <summary>
        /// Checks whether the parameter has the default value (zero) or equals the specified value.
        /// </summary>
        internal static bool EqualOrDefault(uint a, uint b)
        {
            return a == 0 || b == 0 || a == b;
        }
    }

    #region PubSubStatusModel Class
    #if (!OPCUA_EXCLUDE_PubSubStatusModel)
    /// <summary>
    /// An in-memory representation of the PubSubStatusType ObjectType.
    /// </summary>
    [UaTypeDefinition(NodeId = 14643, NamespaceUri = "http://opcfoundation.org/UA/")]
    [SuppressMessage("Microsoft.Naming", "CA1724:TypeNamesShouldNotMatchNamespaces", Justification = "Need to use type name from design.")]
    public class PubSubStatusModel : BaseObjectModel, IPubSubStatusMethods, IDisposable, IMethodDispatcher
    {
        /// <summary>
        /// Whether the parent is enabled. I.e. the parent must be enabled too, when the object itself is enabled.
        /// </summary>
        public bool IsParentEnabled
        {
            get { return m_isParentEnabled; }
            set { SetField(ref m_isParentEnabled, value, nameof(IsParentEnabled)); }
        }

        /// <summary>
        /// Whether the object is disabled. See <see cref="Disable()"/> and <see cref="Enable()"/> methods.
        /// </summary>
        public bool IsDisabled
        {
            get { return m_isDisabled; }
            private set { SetField(ref m_isDisabled, value, nameof(IsDisabled)); }
        }

        /// <summary>
        /// Whether the underlying pub-sub element exists. I.e. the element is created after receiving
        /// a valid configuration. Until then no connection can be operational.
        /// </summary>
        public bool IsConfiguring
        {
            get { return m_isConfiguring; }
            set
            {
                if (PubSubElement == null && !value)
                {
                    throw new InvalidOperationException("The PubSubElement may not be null, when leaving the configuring state.");
                }

                SetField(ref m_isConfiguring, value, nameof(IsConfiguring));
            }
        }

        /// <summary>
        /// The state calculated from the <see cref="IsDisabled"/>, <see cref="IsParentEnabled"/> and <see cref="IsConfiguring"/> property.
        /// </summary>
        public ReducedPubSubState ReducedState
        {
            get { return m_reducedState; }
            private set { SetField(ref m_reducedState, value, nameof(ReducedState)); }
        }

        /// <summary>
        /// Whether the element has an operational error. I.e. the underlying element is
        /// not able to operate in enabled state, but everything is configured correctly.
        /// </summary>
        public bool HasOperationalError
        {
            get { return m_hasOperationalError; }
            private set { SetField(ref m_hasOperationalError, value, nameof(HasOperationalError)); }
        }

        /// <summary>
        /// Whether the underlying pub-sub element reported an error in its diagnostics.
        /// </summary>
        internal bool HasElementError
        {
            get { return m_hasElementError; }
            private set { SetField(ref m_hasElementError, value, nameof(HasElementError)); }
        }

        /// <summary>
        /// Whether the model reported an error.
        /// </summary>
        internal bool HasModelError
        {
            get { return m_hasModelError; }
            set { SetField(ref m_hasModelError, value, nameof(HasModelError)); }
        }

        /// <summary>
        /// The internal element state. Only used when <see cref="ReducedState"/> has the value <see cref="ReducedPubSubState.Enabled"/>.
        /// </summary>
        public PubSubElementState ElementState
        {
            get { return m_elementState; }
            private set { SetField(ref m_elementState, value, nameof(ElementState)); }
        }

        /// <summary>
        /// The pub-sub element represented by this status (i.e. a connection, group, dataset-writer, ...).
        /// </summary>
        /// <exception cref="InvalidOperationException">The reduced state is <see cref="ReducedPubSubState.Enabled"/>.</exception>
        public IPubSubElement PubSubElement
        {
            get
            {
                return m_pubSubElement;
            }
            set
            {
                if (ReducedState == ReducedPubSubState.Enabled)
                {
                    throw new InvalidOperationException("The PubSubElement may only be changed when paused or disabled.");
                }

                if (m_pubSubElement != null)
                {
                    m_pubSubElement.DiagnosticsUpdated -= OnDiagnosticsUpdated;
                }
                if (SetField(ref m_pubSubElement, value, nameof(PubSubElement)))
                {
                    if (m_pubSubElement != null)
                    {
                        m_pubSubElement.DiagnosticsUpdated += OnDiagnosticsUpdated;
                    }
                }
            }
        }

        /// <summary>
        /// An object representing the diagnostics for this element.
        /// </summary>
        public PubSubDiagnosticsModel Diagnostics { get; set; }

        readonly System.Threading.CancellationTokenSource m_cts;
        readonly SynchronizationContextPoster m_synchronizationContext;
        bool m_isParentEnabled;
        bool m_isDisabled;
        bool m_isConfiguring = true;
        ReducedPubSubState m_reducedState;
        bool m_hasOperationalError;
        bool m_hasElementError;
        bool m_hasModelError;
        PubSubElementState m_elementState;
        IPubSubElement m_pubSubElement;
        PubSubState m_State;

        /// <summary>
        /// Initializes the instance from a template / copy.
        /// </summary>
        /// <param name="template">The template.</param>
        /// <remarks>
        /// When a template is specified all properties in the template are copied.
        /// If a typical object is being created the template typically contains the default values
        /// for the Object. This includes all of the children which must also be created as objects
        /// and not as references.
        /// </remarks>
        public PubSubStatusModel(PubSubStatusModel template)
        {
            m_cts = new CancellationTokenSource();
            m_synchronizationContext = SynchronizationContextPoster.Create();

            InitializeState(template);

            PropertyChanged += OnPropertyChanged;
        }

        /// <summary>
        /// Sets the starting state: disabled and paused without a template, else the template's state.
        /// </summary>
        private void InitializeState(PubSubStatusModel template)
        {
            if (template == null)
            {
                IsParentEnabled = false;
                IsDisabled = true;
                State = PubSubState.Disabled;
                ReducedState = ReducedPubSubState.Disabled;
                ElementState = PubSubElementState.Paused;
            }
            else
            {
                IsParentEnabled = template.IsParentEnabled;
                State = template.State;
                IsDisabled = template.IsDisabled;
                ReducedState = template.ReducedState;
                ElementState = template.ElementState;
            }
        }

        /// <summary>
        /// Called when a property of the instance has changed.
        /// Updates values based on other values or handles side-effects.
        /// </summary>
        /// <param name="sender">The object sender.</param>
        /// <param name="e">The <see cref="PropertyChangedEventArgs"/> instance containing the event data.</param>
        private void OnPropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            switch (e.PropertyName)
            {
                case nameof(HasModelError):
                case nameof(HasElementError):
                    HasOperationalError = HasModelError || HasElementError;
                    break;
                case nameof(ReducedState):
                case nameof(ElementState):
                case nameof(HasOperationalError):
                    State = CalcState(ReducedState, ElementState, HasOperationalError);
                    break;
            }
            switch (e.PropertyName)
            {
                case nameof(IsParentEnabled):
                case nameof(IsDisabled):
                case nameof(IsConfiguring):
                {
                    var previousState = ReducedState;
                    ReducedState = CalcReducedState(IsDisabled, IsConfiguring, IsParentEnabled);

                    if (Diagnostics != null && previousState != ReducedState && e.PropertyName == nameof(IsParentEnabled))
                    {
                        if (ReducedState == ReducedPubSubState.Enabled)
                        {
                            Diagnostics.Counters.StateOperationalByParent.Increment();
                        }
                        else if (ReducedState == ReducedPubSubState.Paused)
                        {
                            Diagnostics.Counters.StatePausedByParent.Increment();
                        }
                    }
                    break;
                }
                case nameof(ElementState):
                    OnElementStateChanged(ElementState);
                    break;
                case nameof(ReducedState):
                    if (ReducedState == ReducedPubSubState.Enabled)
                    {
                        if (ElementState == PubSubElementState.Paused)
                        {
                            ElementState = PubSubElementState.Starting;
                        }
                    }
                    else
                    {
                        ElementState = PubSubElementState.Paused;
                    }
                    break;
                case nameof(State):
                    if (Diagnostics != null)
                    {
                        if (State == PubSubState.Error)
                        {
                            Diagnostics.Counters.StateError.Increment();
                        }
                    }
                    break;
            }
        }

        /// <summary>
        /// Calculates the reduced state from 3 parameters.
        /// </summary>
        private static ReducedPubSubState CalcReducedState(bool isDisabled, bool isConfiguring, bool isParentEnabled)
        {
            if (isDisabled || isConfiguring)
            {
                return ReducedPubSubState.Disabled;
            }

            if (!isParentEnabled)
            {
                return ReducedPubSubState.Paused;
            }

            return ReducedPubSubState.Enabled;
        }

        /// <summary>
        /// Called when the element state has changed.
        /// </summary>
        private async void OnElementStateChanged(PubSubElementState elementState)
        {
            switch (elementState)
            {
                case PubSubElementState.Started:
                    break;
                case PubSubElementState.Starting:
                case PubSubElementState.Restarting:
                {
                    PubSubElementState nextState;

                    try
                    {
                        await PubSubElement.StartAsync().ConfigureAwait(false);
                        nextState = PubSubElementState.Started;
                    }
                    catch
                    {
                        nextState = PubSubElementState.StartError;
                    }

                    m_synchronizationContext.Post(() =>
                    {
                        ElementState = nextState;

                        if (Diagnostics != null && elementState == PubSubElementState.Restarting &&
                            nextState == PubSubElementState.Started)
                        {
                            Diagnostics.Counters.StateOperationalFromError.Increment();
                        }
                    });
                    break;
                }
                case PubSubElementState.Paused:
                    PubSubElement.Pause();
                    break;
                case PubSubElementState.StartError:
                {
                    try
                    {
                        await Task.Delay(TimeSpan.FromSeconds(2), m_cts.Token).ConfigureAwait(false);
                    }
                    catch (OperationCanceledException)
                    {
                        break;
                    }

                    m_synchronizationContext.Post(() => ElementState = PubSubElementState.Restarting);
                    break;
                }
            }
        }

        /// <summary>
        /// Waits for asynchronous calls to terminate and clean up resources.
        /// </summary>
        public void Dispose()
        {
            m_synchronizationContext.Dispose();
            m_cts.Cancel();
            IsConfiguring = true;
            PubSubElement = null;
            PropertyChanged -= OnPropertyChanged;
        }

        /// <summary>
        /// Disables the instance, causing all operation on the corresponding pub-sub element to cease.
        /// </summary>
        public void Disable()
        {
            IsDisabled = true;
        }

        /// <summary>
        /// The callback for the Disable method.
        /// </summary>
        public StatusCode Disable(RequestContext context, PubSubStatusModel model)
        {
            if (ReducedState == ReducedPubSubState.Disabled)
            {
                return StatusCodes.BadInvalidState;
            }

            Disable();

            if (Diagnostics != null)
            {
                Diagnostics.Counters.StateDisabledByMethod.Increment();
            }

            return StatusCodes.Good;
        }

        /// <summary>
        /// Enables the instance, ensuring, that the the corresponding pub-sub element is started.
        /// </summary>
        public void Enable()
        {
            IsDisabled = false;
        }

        /// <summary>
        /// Sets the enabled state of the object.
        /// </summary>
        /// <param name="enabled">if set to <c>true</c> sets the Enabled state to <c>true</c> otherwise sets it to <c>false</c>.</param>
        public void SetEnabled(bool enabled)
        {
            IsDisabled = !enabled;
        }

        /// <summary>
        /// The callback for the Enable method.
        /// </summary>
        public StatusCode Enable(RequestContext context, PubSubStatusModel model)
        {
            if (ReducedState == ReducedPubSubState.Enabled)
            {
                return StatusCodes.BadInvalidState;
            }

            Enable();

            if (Diagnostics != null && ReducedState == ReducedPubSubState.Enabled)
            {
                Diagnostics.Counters.StateOperationalByMethod.Increment();
            }

            return StatusCodes.Good;
        }

        /// <summary>
        /// Called when the diagnostics have changed in the pub-sub element.
        /// </summary>
        private void OnDiagnosticsUpdated(object sender, PubSubElementDiagnosticsEventArgs e)
        {
            if (m_cts.IsCancellationRequested)
            {
                return;
            }

            m_synchronizationContext.Post(() => { HasElementError = !e.Status.IsGood(); });
        }

        /// <summary>
        /// Calculates the state from the reduced state and the internal state.
        /// </summary>
        private static PubSubState CalcState(ReducedPubSubState reducedState, PubSubElementState internalState, bool hasOperationalError)
        {
            switch (reducedState)
            {
                case ReducedPubSubState.Disabled:
                    return PubSubState.Disabled;
                case ReducedPubSubState.Paused:
                    return PubSubState.Paused;
                case ReducedPubSubState.Enabled:
                    break;
            }

            switch (internalState)
            {
                case PubSubElementState.Paused:
                case PubSubElementState.Starting:
                    return PubSubState.PreOperational;
                case PubSubElementState.Started:
                    return hasOperationalError ? PubSubState.Error : PubSubState.Operational;
                case PubSubElementState.Restarting:
                    return PubSubState.Error;
                case PubSubElementState.StartError:
                    return PubSubState.Error;
                default:
                    throw new InvalidOperationException($"Impossible internal state {internalState}");
            }
        }
        #region Constructors

        /// <summary>
        /// Initializes the instance.
        /// </summary>
        public PubSubStatusModel() : this(null)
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
        public PubSubStatusModel(PubSubStatusModel template, DummyArgument dummy = null) : base(template)
        {
            m_cts = new CancellationTokenSource();
            m_synchronizationContext = SynchronizationContextPoster.Create();

            InitializeState(template);

            PropertyChanged += OnPropertyChanged;
        }
        #endregion

        #region Public Properties

        /// <summary>
        /// Gets or sets the State.
        /// </summary>
        /// <value>The State.</value>
        [UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
        public PubSubState State
        {
            get => m_State;
            set => SetField(ref m_State, value, nameof(State));
        }
        #endregion

        #region Method Dispatcher

        /// <summary>
        /// Returns the synchronous method dispatcher.
        /// </summary>
        public virtual CallMethodEventHandler GetMethodDispatcher(
            RequestContext context,
            NodeId objectId,
            NodeId methodId
            )
        {
            // return method to invoke.
            return DispatchMethod;
        }

        /// <summary>
        /// Returns the asynchronous method dispatcher.
        /// </summary>
        public virtual CallAsyncMethodEventHandler GetAsyncMethodDispatcher(
            RequestContext context,
            NodeId objectId,
            NodeId methodId
            )
        {
            // return method to invoke.
            return DispatchMethodAsync;
        }

        /// <summary>
        /// The synchronous method dispatcher.
        /// </summary>
        public virtual StatusCode DispatchMethod(
            RequestContext context,
            MethodHandle methodHandle,
            IList<Variant> inputArguments,
            List<StatusCode> inputArgumentResults,
            List<Variant> outputArguments)
        {
           var provider = PubSubStatusMethods ?? this;

            // check if callback interface is provided.
            if (provider == null)
            {
                return StatusCodes.BadUserAccessDenied;
            }

            // Disable
            if (methodHandle.MethodDeclarationId == MethodIds.PubSubStatusType_Disable)
            {
                var statusCode = provider.Disable(
                    context,
                    this
                    );

                return statusCode;
            }

            // Enable
            if (methodHandle.MethodDeclarationId == MethodIds.PubSubStatusType_Enable)
            {
                var statusCode = provider.Enable(
                    context,
                    this
                    );

                return statusCode;
            }

            return StatusCodes.BadMethodInvalid;
        }

      /// <summary>
      /// Gets or sets the PubSubStatusMethods.
      /// </summary>
      /// <value>The PubSubStatusMethods.</value>
      public IPubSubStatusMethods PubSubStatusMethods { get; set; }

        /// <summary>
        /// Gets or sets the PubSubStatusAsyncMethods.
        /// </summary>
        /// <value>The PubSubStatusAsyncMethods.</value>
        public IPubSubStatusAsyncMethods PubSubStatusAsyncMethods { get; set; }

        /// <summary>
        /// The asynchronous method dispatcher.
        /// </summary>
        public virtual async Task<CallMethodResult> DispatchMethodAsync(
            RequestContext context,
            MethodHandle methodHandle,
            IList<Variant> inputArguments)
        {
            // check if callback interface is provided.
            var provider = PubSubStatusAsyncMethods ?? this as IPubSubStatusAsyncMethods;

            var inputArgumentResults = new StatusCodeCollection();
            var outputArguments = new VariantCollection();

            StatusCode statusCode;

            if (provider == null)
            {
                statusCode = StatusCodes.BadNotImplemented;
            }
            else if (methodHandle.MethodDeclarationId == MethodIds.PubSubStatusType_Disable)
            {
                // Disable
                statusCode = await provider.DisableAsync(
                    context,
                    this,
                    context.CancellationToken).ConfigureAwait(false);
            }
            else if (methodHandle.MethodDeclarationId == MethodIds.PubSubStatusType_Enable)
            {
                // Enable
                statusCode = await provider.EnableAsync(
                    context,
                    this,
                    context.CancellationToken).ConfigureAwait(false);
            }
            else
            {
                statusCode = StatusCodes.BadMethodInvalid;
            }

            // return result.
            return new CallMethodResult()
            {
                StatusCode = statusCode,
                InputArgumentResults = inputArgumentResults,
                OutputArguments = outputArguments
            };
        }
        #endregion
    }
    #endif
    #endregion
}
