/*
 * Models an acknowledgeable condition on top of ConditionModel, adding acked and confirmed
 * two-state variables and the rules for changing them. Acknowledge and Confirm set these states,
 * and ResetAcked and ResetConfirmed clear them. Each change happens inside the disposable
 * TransitionRaiser from NewTransition, and after each one UpdateEnabledEffectiveDisplayName
 * recomputes which pending step the enabled state shows. UpdateRetain derives Retain from the same
 * flags, and UpdateEvent copies them into outgoing events through lazily created field handles.
 * Method calls from clients reach DispatchMethod or DispatchMethodAsync, which hand Acknowledge
 * and Confirm to a handler interface and pass any other method to the base class.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using System.Xml.Serialization;
using NormeTra.UaBase;

namespace NormeTra.UaServer
{
  /// <summary>
	/// Models an AcknowledgeableCondition, a condition that can be acknowledged and confirmed.
	/// </summary>
  [UaTypeDefinition(
    NodeId = 2881,
    NamespaceUri = Namespaces.OpcUa)]
	public partial class AcknowledgeableConditionModel : ConditionModel, IMethodDispatcher
	{
    /// <summary>
    /// Both constructors always create this variable. Initialize, ResetAcked, UpdateRetain and
    /// UpdateEvent read it without a null check.
    /// </summary>
    [UaInstanceDeclaration(NamespaceUri=Namespaces.OpcUa)]
    public TwoStateVariableModel AckedState { get; set; }

    /// <summary>
    /// This variable is optional and is created only when a template has one. While it is null,
    /// Confirm returns BadNotSupported and every other member skips confirm handling.
    /// </summary>
    [UaInstanceDeclaration(NamespaceUri=Namespaces.OpcUa)]
    public TwoStateVariableModel ConfirmedState { get; set; }

    /// <summary>
    /// Redeclared with new so the instance declaration attribute applies here, while the value is
    /// still stored in the base class property.
    /// </summary>
    [UaInstanceDeclaration(NamespaceUri=Namespaces.OpcUa)]
    public new TwoStateVariableModel EnabledState { get { return base.EnabledState; } set { base.EnabledState = value; } }

    /// <summary>
    /// Whether the Acked state is ignored when calculating the value of the Retain property.
    /// </summary>
    public bool IsAckedStateIgnored 
    { 
      // UpdateRetain is the only code here that reads this flag.
      get { return m_ignoreAckedState; } 
      set { SetField(ref m_ignoreAckedState, value, "IsAckedStateIgnored"); } 
    }

    /// <summary>
    /// Backing field for IsAckedStateIgnored, written through SetField under the property name.
    /// </summary>
    private bool m_ignoreAckedState;

    /// <summary>
    /// Whether the confirmed state is reset only on disable or on acknowledge too.
    /// </summary>
    public ConfirmedStateResetMode ConfirmedStateResetMode 
    { 
      get { return m_confirmedStateResetMode; } 
      set { SetField(ref m_confirmedStateResetMode, value, "ConfirmedStateResetMode"); } 
    }

    /// <summary>
    /// OnAcknowledge makes Acknowledge clear the confirmed state. OnDisable makes ResetAcked clear
    /// it instead.
    /// </summary>
    private ConfirmedStateResetMode m_confirmedStateResetMode;

    //============================================================================
    // Method - Acknowledge

    /// <summary>
    /// Acknowledges the condition state.
    /// </summary>
    /// <param name="eventId">The event id.</param>
    /// <param name="comment">The comment.</param>
    /// <param name="clientUserId">The user id to identify who acknowledged/confirmed the condition.</param>
    public virtual StatusCode Acknowledge(byte[] eventId, LocalizedText comment, string clientUserId)
    {
      // The caller must name the condition's current event. Any other id is rejected before any
      // state changes.
      if ((ByteString)EventId != eventId)
      {
        return StatusCodes.BadEventIdUnknown;
      }

      if (AckedState == null)
      {
        // return error.
        return StatusCodes.BadNotSupported;
      }

      // A second acknowledge is refused without touching the state or opening a transition.
      if (AckedState.Id)
      {
        // return error.
        return StatusCodes.BadConditionBranchAlreadyAcked;
      }

      using (TransitionRaiser transition = NewTransition())
      {
        // Comment and ClientUserId change only when a comment is supplied. A null comment keeps
        // the previous comment and its user id.
        if (comment != null)
        {
          Comment.Value = comment;
          Comment.SourceTimestamp = Time;
          ClientUserId = clientUserId;
        }

        AckedState.Value = "Acknowledged";
        AckedState.Id = true;
        AckedState.TransitionTime = Time;

        // In this mode each acknowledge demands a fresh Confirm. ResetConfirmed opens its own
        // NewTransition nested inside this one.
        if (ConfirmedStateResetMode == ConfirmedStateResetMode.OnAcknowledge)
        {
          ResetConfirmed();
        }

        // Recomputed after the acked flag changes so the enabled state moves on to the next
        // pending step, for example "Unconfirmed".
        UpdateEnabledEffectiveDisplayName();
      }

      return StatusCodes.Good;
    }

    //============================================================================
    // Method - Confirm

    /// <summary>
    /// Confirms the condition state.
    /// </summary>
    /// <param name="eventId">The event id.</param>
    /// <param name="comment">The comment.</param>
    /// <param name="clientUserId">The UserId to indentify the client that has confirmed the condition.</param>
    public virtual StatusCode Confirm(byte[] eventId, LocalizedText comment, string clientUserId)
    {
      // Same event id check as Acknowledge: a stale id leaves the state unchanged.
      if ((ByteString)EventId != eventId)
      {
        return StatusCodes.BadEventIdUnknown;
      }

      if (ConfirmedState == null)
      {
        // return error.
        return StatusCodes.BadNotSupported;
      }

      // A second confirm is refused without opening a transition.
      if (ConfirmedState.Id)
      {
        // return error.
        return StatusCodes.BadConditionBranchAlreadyConfirmed;
      }

      using (TransitionRaiser transition = NewTransition())
      {
        // Comment and user id are updated only when a comment is given, as in Acknowledge.
        if (comment != null)
        {
          Comment.Value = comment;
          Comment.SourceTimestamp = Time;
          ClientUserId = clientUserId;
        }

        ConfirmedState.Value = "Confirmed";
        ConfirmedState.Id = true;
        ConfirmedState.TransitionTime = Time;

        UpdateEnabledEffectiveDisplayName();
      }

      return StatusCodes.Good;
    }

    //============================================================================
    // Method - ResetAcked

    /// <summary>
    /// Resets the Acked State.
    /// </summary>
    public virtual void ResetAcked()
    {
      // Returns the condition to unacknowledged, which makes it pending again. AckedState must not
      // be null here.
      using (TransitionRaiser transition = NewTransition())
      {
        AckedState.Value = "Unacknowledged";
        AckedState.Id = false;
        AckedState.TransitionTime = Time;

        // With OnDisable, clearing the acked state also clears the confirmed state, so both steps
        // must be repeated.
        if (ConfirmedStateResetMode == ConfirmedStateResetMode.OnDisable)
        {
          ResetConfirmed();
        }
      }
        
      // Unlike Acknowledge, the display name is recomputed after the transition block has been
      // disposed.
      UpdateEnabledEffectiveDisplayName();
    }

    //============================================================================
    // Method - ResetConfirmed

    /// <summary>
    /// Resets the Confirmed State.
    /// </summary>
    public virtual void ResetConfirmed()
    {
      using (TransitionRaiser transition = NewTransition())
      {
        // Safe to call on conditions without a confirmed state. The transition is still opened and
        // the display name still recomputed.
        if (ConfirmedState != null)
        {
          ConfirmedState.Value = "Unconfirmed";
          ConfirmedState.Id = false;
          ConfirmedState.TransitionTime = Time;
        }
      }

      UpdateEnabledEffectiveDisplayName();
    }

    //============================================================================
    // Method - UpdateEnabledEffectiveDisplayName

    /// <summary>
    /// Updates the EffectiveDisplayName and EffectiveTransitionTime property.
    /// </summary>
    public override void UpdateEnabledEffectiveDisplayName()
    {
      // Acked takes priority over confirmed. Example: with acked false, the name is AckedState's
      // effective name, else its value, else "Unacknowledged". With acked true and confirmed
      // false, the confirmed fallbacks apply. With both true, the enabled state's own value is
      // shown.
      EnabledState.EffectiveTransitionTime = Time;

      if (AckedState != null && !AckedState.Id)
      {
        EnabledState.EffectiveDisplayName = AckedState.EffectiveDisplayName ?? AckedState.Value ?? "Unacknowledged";
      }
      else if (ConfirmedState != null && !ConfirmedState.Id)
      {
        EnabledState.EffectiveDisplayName = ConfirmedState.EffectiveDisplayName ?? ConfirmedState.Value ?? "Unconfirmed";
      }
      else
      {
        EnabledState.EffectiveDisplayName = EnabledState.Value;
      }
    }

    /// <summary>
    /// Updates the Retain property.
    /// </summary>
    public override void UpdateRetain()
    {
      // Retain holds only while the condition is enabled and a step is pending. Example: enabled,
      // ignore flag off, acked false gives true. Enabled, acked true, no ConfirmedState gives
      // false. With the ignore flag on, AckedState.Id is not evaluated, so only an unconfirmed
      // ConfirmedState can keep Retain true.
      Retain = (EnabledState.Id && ((!IsAckedStateIgnored && !AckedState.Id) || (ConfirmedState != null && !ConfirmedState.Id)));
    }

    //============================================================================
    // Protected Methods

    /// <summary>
    /// Initializes the object.
    /// </summary>
    protected override void Initialize()
    {
      // Base initialization runs first. Then acked and confirmed start as true, so a new condition
      // has nothing pending. TransitionTime is left unchanged here.
      base.Initialize();

      AckedState.Value = "Acknowledged";
      AckedState.Id = true;

      if (ConfirmedState != null)
      {
        ConfirmedState.Value = "Confirmed";
        ConfirmedState.Id = true;
      }
    }

    #region Initialization
    //============================================================================
    // Constructor

    /// <summary>
    /// Constructs a new instance of an object.
    /// </summary>
    public AcknowledgeableConditionModel() : this(null)
    {}

    /// <summary>
    /// Constructs a new instance of an object.
    /// </summary>
    /// <param name="template">A AcknowledgeableConditionModel which is used to initialize the new instance.</param>
    public AcknowledgeableConditionModel(AcknowledgeableConditionModel template) : base(template)
    {
      // The template's handle cache object is shared by reference, so handles created later
      // through it serve both instances.
      m_FieldHandles = (template != null) ? template.m_FieldHandles : null;

      if (template != null)
      {
        // State variables are copied from the template. ConfirmedState is copied only if the
        // template has one, so optional confirm support carries over.
        AckedState = new TwoStateVariableModel(template.AckedState, null); 

        if (template.ConfirmedState != null)
        {
          ConfirmedState = new TwoStateVariableModel(template.ConfirmedState, null);
        }

        EnabledState = new TwoStateVariableModel(template.EnabledState, null);
      }
      else
      {
        // Without a template no ConfirmedState is created, so confirm stays unsupported until one
        // is assigned.
        AckedState = new TwoStateVariableModel();
        EnabledState = new TwoStateVariableModel();
      }
    }
    #endregion

    #region Private Fields
    /// <summary>
    /// Caches one event field handle per field written by UpdateEvent. A value of 0 means the
    /// handle has not been created yet.
    /// </summary>
    private class FieldHandle
    {
      public int AckedState;
      public int AckedState_FalseState;
      public int AckedState_Id;
      public int AckedState_TransitionTime;
      public int AckedState_TrueState;
      public int ConfirmedState;
      public int ConfirmedState_FalseState;
      public int ConfirmedState_Id;
      public int ConfirmedState_TransitionTime;
      public int ConfirmedState_TrueState;

      public FieldHandle() { }
    }

    private FieldHandle m_FieldHandles;
    #endregion

    #region Public Methods
    /// <summary>
    /// Initializes an event with the contents of the condition.
    /// </summary>
    /// <param name="e">The event to update.</param>
        public override void UpdateEvent(GenericEvent e)
        {
            // This calls the base classes event updating methods
            base.UpdateEvent(e);

            // Create a field handle holder if it does not exist
            if (m_FieldHandles == null)
            {
                // Created on first use, so instances built without a template get their cache
                // here.
                m_FieldHandles = new FieldHandle();
            }

            // Update AckedState field
            if (m_FieldHandles.AckedState == 0)
            {
                // The top-level field is addressed by its name alone. Child properties below use
                // e.ToPath with the parent and child names.
                m_FieldHandles.AckedState = e.Manager.CreateFieldHandle("AckedState");
            }

            // A value is written only when the event manager reports a subscription for that
            // field.
            if (e.Manager.IsSubscribed(m_FieldHandles.AckedState))
            {
                e.Set(m_FieldHandles.AckedState, AckedState.Value);
            }

            // Optional texts are skipped entirely when empty, so no handle is created for them.
            if (!LocalizedText.IsNullOrEmpty(AckedState.FalseState))
            {
                if (m_FieldHandles.AckedState_FalseState == 0)
                {
                    m_FieldHandles.AckedState_FalseState = e.Manager.CreateFieldHandle(e.ToPath("AckedState", "FalseState"));
                }

                if (e.Manager.IsSubscribed(m_FieldHandles.AckedState_FalseState))
                {
                    e.Set(m_FieldHandles.AckedState_FalseState, AckedState.FalseState);
                }
            }

            // Id is always handled, unlike the optional FalseState, TrueState and TransitionTime.
            if (m_FieldHandles.AckedState_Id == 0)
            {
                m_FieldHandles.AckedState_Id = e.Manager.CreateFieldHandle(e.ToPath("AckedState", "Id"));
            }

            if (e.Manager.IsSubscribed(m_FieldHandles.AckedState_Id))
            {
                e.Set(m_FieldHandles.AckedState_Id, AckedState.Id);
            }

            // TransitionTime stays null until a transition sets it. Until then the field is
            // neither created nor set.
            if (AckedState.TransitionTime != null)
            {
                if (m_FieldHandles.AckedState_TransitionTime == 0)
                {
                    m_FieldHandles.AckedState_TransitionTime = e.Manager.CreateFieldHandle(e.ToPath("AckedState", "TransitionTime"));
                }

                if (e.Manager.IsSubscribed(m_FieldHandles.AckedState_TransitionTime))
                {
                    // The value inside the nullable is written, not the nullable itself.
                    e.Set(m_FieldHandles.AckedState_TransitionTime, AckedState.TransitionTime.Value);
                }
            }

            if (!LocalizedText.IsNullOrEmpty(AckedState.TrueState))
            {
                if (m_FieldHandles.AckedState_TrueState == 0)
                {
                    m_FieldHandles.AckedState_TrueState = e.Manager.CreateFieldHandle(e.ToPath("AckedState", "TrueState"));
                }

                if (e.Manager.IsSubscribed(m_FieldHandles.AckedState_TrueState))
                {
                    e.Set(m_FieldHandles.AckedState_TrueState, AckedState.TrueState);
                }
            }

            // Update ConfirmedState field
            if (ConfirmedState != null)
            {
                if (m_FieldHandles.ConfirmedState == 0)
                {
                    m_FieldHandles.ConfirmedState = e.Manager.CreateFieldHandle("ConfirmedState");
                }

                if (e.Manager.IsSubscribed(m_FieldHandles.ConfirmedState))
                {
                    e.Set(m_FieldHandles.ConfirmedState, ConfirmedState.Value);
                }

                if (!LocalizedText.IsNullOrEmpty(ConfirmedState.FalseState))
                {
                    if (m_FieldHandles.ConfirmedState_FalseState == 0)
                    {
                        m_FieldHandles.ConfirmedState_FalseState = e.Manager.CreateFieldHandle(e.ToPath("ConfirmedState", "FalseState"));
                    }

                    if (e.Manager.IsSubscribed(m_FieldHandles.ConfirmedState_FalseState))
                    {
                        e.Set(m_FieldHandles.ConfirmedState_FalseState, ConfirmedState.FalseState);
                    }
                }

                if (m_FieldHandles.ConfirmedState_Id == 0)
                {
                    m_FieldHandles.ConfirmedState_Id = e.Manager.CreateFieldHandle(e.ToPath("ConfirmedState", "Id"));
                }

                if (e.Manager.IsSubscribed(m_FieldHandles.ConfirmedState_Id))
                {
                    e.Set(m_FieldHandles.ConfirmedState_Id, ConfirmedState.Id);
                }

                if (ConfirmedState.TransitionTime != null)
                {
                    if (m_FieldHandles.ConfirmedState_TransitionTime == 0)
                    {
                        m_FieldHandles.ConfirmedState_TransitionTime = e.Manager.CreateFieldHandle(e.ToPath("ConfirmedState", "TransitionTime"));
                    }

                    if (e.Manager.IsSubscribed(m_FieldHandles.ConfirmedState_TransitionTime))
                    {
                        e.Set(m_FieldHandles.ConfirmedState_TransitionTime, ConfirmedState.TransitionTime.Value);
                    }
                }

                if (!LocalizedText.IsNullOrEmpty(ConfirmedState.TrueState))
                {
                    if (m_FieldHandles.ConfirmedState_TrueState == 0)
                    {
                        m_FieldHandles.ConfirmedState_TrueState = e.Manager.CreateFieldHandle(e.ToPath("ConfirmedState", "TrueState"));
                    }

                    if (e.Manager.IsSubscribed(m_FieldHandles.ConfirmedState_TrueState))
                    {
                        e.Set(m_FieldHandles.ConfirmedState_TrueState, ConfirmedState.TrueState);
                    }
                }
            }
        }

    //============================================================================
    // Method dispatching

    public override CallMethodEventHandler GetMethodDispatcher(
    RequestContext context,
    NodeId objectId,
    NodeId methodId)
    {
      // The same dispatcher is returned for every object and method id. The method id is checked
      // inside DispatchMethod.
      return DispatchMethod;
    }

    public override CallAsyncMethodEventHandler GetAsyncMethodDispatcher(
      RequestContext context,
      NodeId objectId,
      NodeId methodId)
    {
        // Asynchronous counterpart: DispatchMethodAsync does the method id check.
        return DispatchMethodAsync;
    }

    public override StatusCode DispatchMethod(
      RequestContext context,
      MethodHandle methodHandle,
      IList<Variant> inputArguments,
      List<StatusCode> inputArgumentResults,
      List<Variant> outputArguments)
    {
      // ConditionMethods is preferred as the handler. If it does not implement the interface, the
      // model itself is used when a subclass implements it. If neither does, the call is refused.
      if (ConditionMethods is not IAcknowledgeableConditionMethods acknowledgeableConditionMethods)
      {
        if (this is not IAcknowledgeableConditionMethods acknowledgeableConditionMethods2)
        {
          return StatusCodes.BadUserAccessDenied;
        }
        else
        {
          acknowledgeableConditionMethods = acknowledgeableConditionMethods2;
        }
      }

      // Arguments are read by position: first the event id, then the comment. The handler receives
      // this model and the request context. It does not receive the client user id argument used
      // by the model's own Acknowledge.
      if (methodHandle.MethodDeclarationId == MethodIds.AcknowledgeableConditionType_Acknowledge)
      {
            var status = acknowledgeableConditionMethods.Acknowledge(
                    context,
                    this,
                    inputArguments[0].ToByteString(),
                    inputArguments[1].ToLocalizedText());

            status.IsGood();

            return status;
      }

      // Confirm follows the same path as Acknowledge: the handler's result is returned as is.
      if (methodHandle.MethodDeclarationId == MethodIds.AcknowledgeableConditionType_Confirm)
      {
        var status = acknowledgeableConditionMethods.Confirm(
                context,
                this,
                inputArguments[0].ToByteString(),
                inputArguments[1].ToLocalizedText());

            status.IsGood();

            return status;
      }

      // Any method id other than Acknowledge or Confirm is left to ConditionModel.
      return base.DispatchMethod(context, methodHandle, inputArguments, inputArgumentResults, outputArguments);
    }

    public override async Task<CallMethodResult> DispatchMethodAsync(
      RequestContext context,
      MethodHandle methodHandle,
      IList<Variant> inputArguments)
    {
      // ConditionAsyncMethods is tried first, then the model itself. With neither, the result is
      // BadNotImplemented, whereas the synchronous path returns BadUserAccessDenied.
      var dispatcher =
        ConditionAsyncMethods as IAcknowledgeableConditionAsyncMethods ??
        this as IAcknowledgeableConditionAsyncMethods;

      // Acknowledge and Confirm produce no per-argument results or outputs, so empty collections
      // are returned.
      var inputArgumentResults = new StatusCodeCollection();
      var outputArguments = new VariantCollection();

      StatusCode status;
      if (dispatcher == null)
      {
        status = StatusCodes.BadNotImplemented;
      }
      else if (methodHandle.MethodDeclarationId == MethodIds.AcknowledgeableConditionType_Acknowledge)
      {
        // The request's cancellation token is passed through so the handler can stop work for a
        // cancelled call.
        status = await dispatcher.AcknowledgeAsync(
            context,
            this,
            inputArguments[0].ToByteString(),
            inputArguments[1].ToLocalizedText(),
            context.CancellationToken).ConfigureAwait(false);
      }
      else if (methodHandle.MethodDeclarationId == MethodIds.AcknowledgeableConditionType_Confirm)
      {
        status = await dispatcher.ConfirmAsync(
            context,
            this,
            inputArguments[0].ToByteString(),
            inputArguments[1].ToLocalizedText(),
            context.CancellationToken).ConfigureAwait(false);
      }
      else
      {
        // Results from the base class are returned as they are, not rebuilt.
        return await base.DispatchMethodAsync(context, methodHandle, inputArguments).ConfigureAwait(false);
      }

      // Wraps the handler's status with the empty collections.
      return new CallMethodResult()
      {
        StatusCode = status,
        InputArgumentResults = inputArgumentResults,
        OutputArguments = outputArguments,
      };
    }

    #endregion
  }
}
