/*
 * Keeps the live state of an alarm condition and moves it between shelving, suppression,
 * out-of-service, latching, silencing and activation states. Each state-changing method first
 * returns a Bad status when the needed sub-state is absent or already in the target state.
 * Otherwise it changes the sub-state inside a NewTransition block, then refreshes the
 * SuppressedOrShelved flag, the optional comment and the EnabledState display text, in that order.
 * UpdateEvent copies these values into outgoing events through cached field handles. The two
 * dispatchers route client method calls by declared method id to a service interface, with
 * unmatched ids going to the base class.
 */
using System;
using System.Threading.Tasks;
using System.Collections.Generic;
using NormeTra.UaBase;
    
namespace NormeTra.UaServer
{
	#region AlarmConditionModel Class
	/// <summary> 
	/// Type Model for the AlarmConditionType ObjectType.
	/// </summary>
	[UaTypeDefinition(NodeId = 2915u, NamespaceUri = "http://opcfoundation.org/UA/")]
	public class AlarmConditionModel : AcknowledgeableConditionModel, IMethodDispatcher
	{
		#region Public Properties

		/// <summary>
		/// Gets or sets the value of the AutoAcknowledgeMode property.
		/// </summary>
		public AutoAcknowledgeMode AutoAcknowledgeMode
		{
			get { return m_autoAcknowledgeMode; }

			// Read by Activate and Inactivate. OnActivate acknowledges during activation and
			// OnInactivate during inactivation. Activate calls ResetAcked for every value except
			// OnActivate.
			set { this.SetField(ref m_autoAcknowledgeMode, value, "AutoAcknowledgeMode"); }
		}

		#endregion

		#region IAlarmConditionMethods Members

		/// <summary>
		/// Oneshot shelves the alarm.
		/// </summary>
		/// <param name="comment">Comment for the shelve</param>
		/// <param name="clientUserId">Id of the user that modified the Comment.</param>
		/// <returns>The result of the operation.</returns>
		public StatusCode OneShotShelve(LocalizedText comment, string clientUserId)
		{
			// A condition without a ShelvingState cannot be shelved at all. Only the one-shot
			// state is refused here, so an alarm that is timed-shelved can switch straight to
			// one-shot shelving.
			if (ShelvingState == null) { return StatusCodes.BadNotSupported; }
			if (ShelvingState.InternalState == ShelvedStateMachineModel.State.OneShotShelved)
			{
				return StatusCodes.BadConditionAlreadyShelved;
			}

			// Every change in this block is grouped under the TransitionRaiser from NewTransition,
			// which is disposed when the block ends. The early returns above come before it, so a
			// refused call creates no TransitionRaiser and changes nothing.
			using (TransitionRaiser transitionRaiser = NewTransition())
			{
				ShelvingState.SwitchToState(ShelvedStateMachineModel.State.OneShotShelved);

				// LastTransition can be null. When it is present it is stamped with the
				// condition's Time, the same clock used for the comment timestamp below.
				if (ShelvingState.LastTransition != null) { ShelvingState.LastTransition.TransitionTime = Time; }

				// Must follow SwitchToState, because UpdateSuppressedOrShelved reads
				// ShelvingState.CurrentState to compute the flag.
				UpdateSuppressedOrShelved();

				// A null comment, as passed by the parameterless overload, leaves both Comment and
				// ClientUserId as they were. The user id is only ever stored together with a
				// comment.
				if (comment != null)
				{
					Comment.Value = comment;
					Comment.SourceTimestamp = this.Time;
					this.ClientUserId = clientUserId;
				}

				// Runs last so the EnabledState display text sees the new shelving state. In that
				// text, shelved outranks out of service, acknowledgement and activity, but not
				// suppression.
				UpdateEnabledEffectiveDisplayName();
			}

			return StatusCodes.Good;
		}

		/// <summary>
		/// Oneshot shelves the alarm.
		/// </summary>
		/// <returns>The result of the operation.</returns>
		public StatusCode OneShotShelve()
		{
			// Shelves without a comment, so Comment and ClientUserId stay unchanged.
			return OneShotShelve(null, null);
		}

		/// <summary>
		/// Timed shelves the alarm.
		/// </summary>
		/// <param name="comment">Comment for the shelve</param>
		/// <param name="clientUserId">Id of the user that modified the Comment.</param>
		/// <returns>The result of the operation.</returns>
		public StatusCode TimedShelve(LocalizedText comment, string clientUserId)
		{
			if (ShelvingState == null) { return StatusCodes.BadNotSupported; }
			// As in OneShotShelve, only the matching state is refused, so an alarm that is
			// one-shot shelved may move directly to timed shelving.
			if (ShelvingState.InternalState == ShelvedStateMachineModel.State.TimedShelved)
			{
				return StatusCodes.BadConditionAlreadyShelved;
			}

			using (TransitionRaiser transitionRaiser = NewTransition())
			{
				ShelvingState.SwitchToState(ShelvedStateMachineModel.State.TimedShelved);

				if (ShelvingState.LastTransition != null) { ShelvingState.LastTransition.TransitionTime = Time; }

				// A timed-shelved alarm counts as shelved here, the same as one-shot, so
				// SuppressedOrShelved becomes true.
				UpdateSuppressedOrShelved();

				if (comment != null)
				{
					Comment.Value = comment;
					Comment.SourceTimestamp = this.Time;
					this.ClientUserId = clientUserId;
				}

				UpdateEnabledEffectiveDisplayName();
			}

			return StatusCodes.Good;
		}

		/// <summary>
		/// Timed shelves the alarm.
		/// </summary>
		/// <returns>The result of the operation.</returns>
		public StatusCode TimedShelve()
		{
			// Shelves without a comment, so Comment and ClientUserId stay unchanged.
			return TimedShelve(null, null);
		}

		/// <summary>
		/// Unshelves the alarm.
		/// </summary>
		/// <param name="comment">Comment for the unshelve.</param>
		/// <param name="clientUserId">Id of the user that modified the Comment.</param>
		/// <returns>The result of the operation.</returns>
		public StatusCode Unshelve(LocalizedText comment, string clientUserId)
		{
			if (ShelvingState == null) { return StatusCodes.BadNotSupported; }
			// Both shelved states are accepted. Only an alarm that is already unshelved gets
			// BadConditionNotShelved. Inactivate calls the parameterless overload when the alarm
			// is one-shot shelved.
			if (ShelvingState.InternalState == ShelvedStateMachineModel.State.Unshelved)
			{
				return StatusCodes.BadConditionNotShelved;
			}

			using (TransitionRaiser transitionRaiser = NewTransition())
			{
				ShelvingState.SwitchToState(ShelvedStateMachineModel.State.Unshelved);

				if (ShelvingState.LastTransition != null) { ShelvingState.LastTransition.TransitionTime = Time; }

				// After unshelving, SuppressedOrShelved stays true only if suppression or
				// out-of-service still holds.
				UpdateSuppressedOrShelved();

				if (comment != null)
				{
					Comment.Value = comment;
					Comment.SourceTimestamp = this.Time;
					this.ClientUserId = clientUserId;
				}

				UpdateEnabledEffectiveDisplayName();
			}

			return StatusCodes.Good;
		}

		/// <summary>
		/// Unshelves the alarm.
		/// </summary>
		/// <returns>The result of the operation.</returns>
		public StatusCode Unshelve()
		{
			// Unshelves without touching Comment or ClientUserId; this is the overload Inactivate
			// uses.
			return Unshelve(null, null);
		}

		#endregion

		#region IAlarmConditionMethods Members

		/// <summary>
		/// Suppress the alarm.
		/// </summary>
		/// <param name="comment">The comment.</param>
		/// <param name="clientUserId">The user id.</param>
		/// <returns>The result of the operation.</returns>
		public virtual StatusCode Suppress(LocalizedText comment, string clientUserId)
		{
			// SuppressedState.Id is the flag, where true means suppressed. Suppressing an alarm
			// that is already suppressed is refused with BadInvalidState rather than treated as a
			// no-op.
			if (SuppressedState == null) { return StatusCodes.BadNotSupported; }
			if (SuppressedState.Id) { return StatusCodes.BadInvalidState; }

			using (TransitionRaiser transitionRaiser = NewTransition())
			{
				// Value, Id and TransitionTime are set together, so the fields UpdateEvent writes
				// agree with one another. The text is a fixed string.
				SuppressedState.Value = new LocalizedText("Suppressed");
				SuppressedState.Id = true;
				SuppressedState.TransitionTime = Time;

				// Suppression alone makes SuppressedOrShelved true, whatever the shelving state.
				UpdateSuppressedOrShelved();

				if (comment != null)
				{
					Comment.Value = comment;
					Comment.SourceTimestamp = this.Time;
					this.ClientUserId = clientUserId;
				}

				// Suppressed has top priority in the EnabledState display text. After this call
				// the text shows suppression even for an alarm that is active and unacknowledged.
				UpdateEnabledEffectiveDisplayName();
			}

			return StatusCodes.Good;
		}


		/// <summary>
		/// Suppress the alarm.
		/// </summary>
		/// <returns>The result of the operation.</returns>
		public virtual StatusCode Suppress()
		{
			return Suppress(null, null);
		}

		/// <summary>
		/// Unsuppress the alarm.
		/// </summary>
		/// <param name="comment">The comment.</param>
		/// <param name="clientUserId">The user id.</param>
		/// <returns>The result of the operation.</returns>
		public virtual StatusCode Unsuppress(LocalizedText comment, string clientUserId)
		{
			if (SuppressedState == null) { return StatusCodes.BadNotSupported; }
			// The reverse guard: unsuppressing is allowed only while Id is true.
			if (!SuppressedState.Id) { return StatusCodes.BadInvalidState; }

			using (TransitionRaiser transitionRaiser = NewTransition())
			{
				SuppressedState.Value = new LocalizedText("Unsuppressed");
				SuppressedState.Id = false;
				SuppressedState.TransitionTime = Time;

				// Example: an alarm that is both suppressed and one-shot shelved keeps
				// SuppressedOrShelved true after this step, because the shelving term still holds.
				UpdateSuppressedOrShelved();

				if (comment != null)
				{
					Comment.Value = comment;
					Comment.SourceTimestamp = this.Time;
					this.ClientUserId = clientUserId;
				}

				// With suppression gone, the display text falls to the next state in the priority
				// chain, for example the shelving state if the alarm is shelved.
				UpdateEnabledEffectiveDisplayName();
			}

			return StatusCodes.Good;
		}

		/// <summary>
		/// Unsuppress the alarm.
		/// </summary>
		/// <returns>The result of the operation.</returns>
		public virtual StatusCode Unsuppress()
		{
			return Unsuppress(null, null);
		}

		/// <summary>
		/// Removes the alarm from service.
		/// </summary>
		/// <param name="comment">The comment.</param>
		/// <param name="clientUserId">The user id.</param>
		/// <returns>The result of the operation.</returns>
		public virtual StatusCode RemoveFromService(LocalizedText comment, string clientUserId)
		{
			if (OutOfServiceState == null) { return StatusCodes.BadNotSupported; }
			// OutOfServiceState.Id true means out of service. Removing an alarm that is already
			// out of service is refused.
			if (OutOfServiceState.Id) { return StatusCodes.BadInvalidState; }

			using (TransitionRaiser transitionRaiser = NewTransition())
			{
				OutOfServiceState.Value = new LocalizedText("Out Of Service");
				OutOfServiceState.Id = true;
				OutOfServiceState.TransitionTime = Time;

				// Out of service counts toward SuppressedOrShelved in the same way as suppression
				// and shelving.
				UpdateSuppressedOrShelved();

				if (comment != null)
				{
					Comment.Value = comment;
					Comment.SourceTimestamp = this.Time;
					this.ClientUserId = clientUserId;
				}

				// Out of service ranks third in the display priority, below suppressed and shelved
				// and above acknowledgement and activity.
				UpdateEnabledEffectiveDisplayName();
			}

			return StatusCodes.Good;
		}

		/// <summary>
		/// Removes the alarm from service.
		/// </summary>
		/// <returns>The result of the operation.</returns>
		public virtual StatusCode RemoveFromService()
		{
			return RemoveFromService(null, null);
		}

		/// <summary>
		/// Places the alarm in service.
		/// </summary>
		/// <param name="comment">The comment.</param>
		/// <param name="clientUserId">The user id.</param>
		/// <returns>The result of the operation.</returns>
		public virtual StatusCode PlaceInService(LocalizedText comment, string clientUserId)
		{
			if (OutOfServiceState == null) { return StatusCodes.BadNotSupported; }
			// Placing in service is allowed only while the alarm is out of service, that is, while
			// Id is true.
			if (!OutOfServiceState.Id) { return StatusCodes.BadInvalidState; }

			using (TransitionRaiser transitionRaiser = NewTransition())
			{
				OutOfServiceState.Value = new LocalizedText("In Service");
				OutOfServiceState.Id = false;
				OutOfServiceState.TransitionTime = Time;

				// Example: an alarm that is in service again but still timed-shelved keeps
				// SuppressedOrShelved true.
				UpdateSuppressedOrShelved();

				if (comment != null)
				{
					Comment.Value = comment;
					Comment.SourceTimestamp = this.Time;
					this.ClientUserId = clientUserId;
				}

				UpdateEnabledEffectiveDisplayName();
			}

			return StatusCodes.Good;
		}

		/// <summary>
		/// Places the alarm in service.
		/// </summary>
		/// <returns>The result of the operation.</returns>
		public virtual StatusCode PlaceInService()
		{
			return PlaceInService(null, null);
		}

		/// <summary>
		/// Reset the latched alarm.
		/// </summary>
		/// <param name="comment">The comment.</param>
		/// <param name="clientUserId">The user id.</param>
		/// <returns>The result of the operation.</returns>
		public virtual StatusCode Reset(LocalizedText comment, string clientUserId)
		{
			// Reset needs both LatchedState and ActiveState. Alarms without a LatchedState get
			// BadNotSupported.
			if (LatchedState == null || ActiveState == null) { return StatusCodes.BadNotSupported; }
			// A reset is accepted only for an alarm that is latched and no longer active. Example:
			// latched and active gives BadInvalidState; latched and inactive becomes unlatched;
			// already unlatched gives BadInvalidState.
			if (!LatchedState.Id || ActiveState.Id) { return StatusCodes.BadInvalidState; }

			using (TransitionRaiser transitionRaiser = NewTransition())
			{
				// Unlike the other transitions, UpdateSuppressedOrShelved is not called, because
				// the latch plays no part in that flag. Clearing the latch does remove one of the
				// terms UpdateRetain tests.
				LatchedState.Value = new LocalizedText("Unlatched");
				LatchedState.Id = false;
				LatchedState.TransitionTime = Time;

				if (comment != null)
				{
					Comment.Value = comment;
					Comment.SourceTimestamp = this.Time;
					this.ClientUserId = clientUserId;
				}

				UpdateEnabledEffectiveDisplayName();
			}

			return StatusCodes.Good;
		}

		/// <summary>
		/// Reset the latched alarm.
		/// </summary>
		/// <returns>The result of the operation.</returns>
		public virtual StatusCode Reset()
		{
			return Reset(null, null);
		}
		#endregion

		/// <summary>
		/// Silences this instance.
		/// </summary>
		/// <returns>The result of the operation.</returns>
		public virtual StatusCode Silence()
		{
			// Silencing only changes SilenceState. No display-name or SuppressedOrShelved update
			// follows, because neither reads SilenceState. Within this class only Activate and
			// Initialize set it back to Not Silenced.
			if (SilenceState == null) { return StatusCodes.BadNotSupported; }
			if (SilenceState.Id) { return StatusCodes.BadInvalidState; }

			using (TransitionRaiser transitionRaiser = NewTransition())
			{
				SilenceState.Value = new LocalizedText("Silenced");
				SilenceState.Id = true;
				SilenceState.TransitionTime = Time;
			}

			return StatusCodes.Good;
		}

		/// <summary>
		/// Activates this instance.
		/// </summary>
		/// <returns>The result of the operation.</returns>
		public virtual StatusCode Activate()
		{
			// Activating an alarm that is already active is refused, so a repeated call does not
			// re-run the acknowledge, latch and silence steps below.
			if (ActiveState == null) { return StatusCodes.BadNotSupported; }
			if (ActiveState.Id) { return StatusCodes.BadInvalidState; }

			using (TransitionRaiser transitionRaiser = NewTransition())
			{
				ActiveState.Value = new LocalizedText("Active");
				ActiveState.Id = true;
				ActiveState.TransitionTime = Time;

				// OnActivate acknowledges at once with the condition's own EventId, which passes
				// the EventId check in Acknowledge. That Acknowledge also calls Silence.
				if (AutoAcknowledgeMode == NormeTra.UaServer.AutoAcknowledgeMode.OnActivate)
				{
					this.Acknowledge(this.EventId, null, null);
				}
				else
				{
					// Every other mode, OnInactivate included, takes the ResetAcked path here.
					this.ResetAcked();
				}

				// typical OnInput alarms (also known as Boolean alarms) have no LatchedState
				if (LatchedState != null)
				{
					// The latch is set on every activation. Within this class it is cleared only
					// by Reset, once the alarm is inactive again.
					LatchedState.Value = new LocalizedText("Latched");
					LatchedState.Id = true;
					LatchedState.TransitionTime = Time;
				}

				// typical OnInput alarms (also known as Boolean alarms) have no SilenceState
				if (SilenceState != null)
				{
					// These lines run after the acknowledge step above. So the alarm leaves
					// Activate as Not Silenced even when the automatic acknowledge silenced it.
					SilenceState.Value = new LocalizedText("Not Silenced");
					SilenceState.Id = false;
					SilenceState.TransitionTime = Time;
				}

				// The active display name is refreshed before the enabled one, and both after
				// every sub-state change in this block. The enabled text depends on ActiveState
				// and AckedState.
				UpdateActiveEffectiveDisplayName();
				UpdateEnabledEffectiveDisplayName();
			}

			return StatusCodes.Good;
		}

		/// <summary>
		/// Inactivates this instance.
		/// </summary>
		/// <returns>The result of the operation.</returns>
		public virtual StatusCode Inactivate()
		{
			if (ActiveState == null) { return StatusCodes.BadNotSupported; }
			// Inactivating an alarm that is already inactive is refused, so a one-shot shelve is
			// not dropped twice.
			if (!ActiveState.Id) { return StatusCodes.BadInvalidState; }

			using (TransitionRaiser transitionRaiser = NewTransition())
			{
				ActiveState.Value = new LocalizedText("Inactive");
				ActiveState.Id = false;
				ActiveState.TransitionTime = Time;

				// A one-shot shelve lasts only until the alarm next goes inactive. Unshelve runs
				// inside this transition block and its status is not checked. A timed shelve is
				// left in place.
				if (ShelvingState != null && ShelvingState.CurrentState.Id == ObjectIds.ShelvedStateMachineType_OneShotShelved)
				{
					Unshelve();
				}

				// With OnInactivate the acknowledge happens here. Unlike Activate, other modes get
				// no ResetAcked call, so the acknowledged state is left as it was.
				if (AutoAcknowledgeMode == NormeTra.UaServer.AutoAcknowledgeMode.OnInactivate)
				{
					this.Acknowledge(this.EventId, null, null);
				}

				UpdateActiveEffectiveDisplayName();
				UpdateEnabledEffectiveDisplayName();
			}

			return StatusCodes.Good;
		}

		/// <summary>
		/// Acknowledge and Silence.
		/// </summary>
		/// <param name="eventId">The eventid of the original event.</param>
		/// <param name="comment">The comment.</param>
		/// <param name="clientUserId">The user that acknowledges</param>
		/// <returns>The result of the operation.</returns>
		public override StatusCode Acknowledge(byte[] eventId, LocalizedText comment, string clientUserId)
		{
			// The caller's eventId is checked here, because MergeTransitions gives the condition
			// a new EventId before the base call could check it.
			if ((ByteString)EventId != eventId)
			{
				// A mismatched id returns before any transition block is opened, so nothing
				// changes.
				return StatusCodes.BadEventIdUnknown;
			}

			// Acknowledge and Silence run inside one merged transition block, so the silence
			// change belongs to the same TransitionRaiser as the acknowledgement.
			using (TransitionRaiser transitionRaiser = MergeTransitions())
			{
				// The condition's current EventId is passed, not the caller's, so the base check
				// sees the id as it stands after MergeTransitions.
				StatusCode statusCode = base.Acknowledge(EventId, comment, clientUserId);
				if (statusCode.IsGood())
				{
					// Silence's own status is ignored. For an alarm without a SilenceState, or one
					// already silenced, the call still reports the acknowledge result.
					Silence();
				}

				// Returning inside the using block still disposes the TransitionRaiser, after the
				// status has been computed.
				return statusCode;
			}
		}

		/// <summary>
		/// Updates the (displayed) state of the enabled state.
		/// </summary>
		public override void UpdateEnabledEffectiveDisplayName()
		{
			// The effective transition time is restamped on every call, even when the chosen text
			// does not change.
			EnabledState.EffectiveTransitionTime = this.Time;

			// The branches form a priority order: suppressed, shelved, out of service,
			// unacknowledged, unconfirmed, active, latched, then EnabledState.Value. Example: an
			// alarm that is active, unacknowledged and out of service shows the out-of-service
			// text. In each branch the sub-state's EffectiveDisplayName is preferred, then its
			// Value, and the fixed string is used only when both are null.
			if (this.SuppressedState != null && this.SuppressedState.Id)
			{
				EnabledState.EffectiveDisplayName = this.SuppressedState.EffectiveDisplayName ?? this.SuppressedState.Value ?? "Suppressed";
			}
			else if (this.ShelvingState != null && this.ShelvingState.CurrentState.Id != ObjectIds.ShelvedStateMachineType_Unshelved)
			{
				EnabledState.EffectiveDisplayName = this.ShelvingState.CurrentState.EffectiveDisplayName ?? this.ShelvingState.CurrentState.Value ?? "Shelved";
			}
			else if (this.OutOfServiceState != null && this.OutOfServiceState.Id)
			{
				EnabledState.EffectiveDisplayName = this.OutOfServiceState.EffectiveDisplayName ?? this.OutOfServiceState.Value ?? "Out Of Service";
			}
			else if (this.AckedState != null && !this.AckedState.Id)
			{
				EnabledState.EffectiveDisplayName = this.AckedState.EffectiveDisplayName ?? this.AckedState.Value ?? "Unacknowledged";
			}
			else if (this.ConfirmedState != null && !this.ConfirmedState.Id)
			{
				EnabledState.EffectiveDisplayName = this.ConfirmedState.EffectiveDisplayName ?? this.ConfirmedState.Value ?? "Unconfirmed";
			}
			else if (this.ActiveState != null && this.ActiveState.Id)
			{
				EnabledState.EffectiveDisplayName = this.ActiveState.EffectiveDisplayName ?? this.ActiveState.Value ?? "Active";
			}
			else if (this.LatchedState != null && this.LatchedState.Id)
			{
				EnabledState.EffectiveDisplayName = this.LatchedState.EffectiveDisplayName ?? this.LatchedState.Value ?? "Latched";
			}
			else
			{
				// No special state applies, so the display text mirrors EnabledState's own value.
				EnabledState.EffectiveDisplayName = this.EnabledState.Value;
			}
		}

		/// <summary>
		/// Updates the (displayed) state for active/inactive.
		/// </summary>
		public virtual void UpdateActiveEffectiveDisplayName()
		{
			// ActiveState is used without a null check. The callers in this class, Activate and
			// Inactivate, have already checked it.
			ActiveState.EffectiveTransitionTime = this.Time;

			// The effective name is simply the current value, Active or Inactive as set by
			// Activate, Inactivate and Initialize.
			ActiveState.EffectiveDisplayName = this.ActiveState.Value;
		}

		/// <summary>
		/// Updates the retain state.
		/// </summary>
		public override void UpdateRetain()
		{
			// Retain holds when the condition is enabled and at least one reason remains: an
			// acknowledgement is still due (AckedState false and not ignored), a confirmation is
			// still due, the alarm is active, or it is latched. Example: enabled, acknowledged, no
			// ConfirmedState, inactive but latched gives true; after Reset clears the latch it
			// gives false. A disabled condition is never retained. AckedState is not read when
			// IsAckedStateIgnored is true.
			this.Retain = this.EnabledState.Id &&
						  (!(this.IsAckedStateIgnored || this.AckedState.Id == true) ||
						   !(this.ConfirmedState == null || this.ConfirmedState.Id == true) ||
						   this.ActiveState.Id == true || (this.LatchedState != null && this.LatchedState.Id == true));
		}

		/// <summary>
		/// Updates the suppressed or shelved.
		/// </summary>
		private void UpdateSuppressedOrShelved()
		{
			// True if any of three holds: shelved in either shelved state, suppressed, or out of
			// service. An absent sub-state counts as false. Example: unshelved, not suppressed but
			// out of service gives true.
			SuppressedOrShelved = ShelvingState != null && ShelvingState.CurrentState.Id != ObjectIds.ShelvedStateMachineType_Unshelved
				 || SuppressedState != null && SuppressedState.Id
				 || OutOfServiceState != null && OutOfServiceState.Id;
		}

		/// <summary>
		/// Links the ShelvingState back to this alarm before the base activation runs, so the link
		/// already exists during anything the base does while activating.
		/// </summary>
		public override void ActivateModel(RequestContext context)
		{
			// assign parent alarm
			if (ShelvingState != null) ShelvingState.ParentAlarm = this;

			base.ActivateModel(context);
		}

		/// <summary>
		/// Sets the initial state after base.Initialize: inactive, unshelved, unlatched, in
		/// service, not silenced and unsuppressed. ActiveState is assumed to exist; the other
		/// sub-states are set only when present. No TransitionRaiser is used here and no
		/// TransitionTime is written.
		/// </summary>
		protected override void Initialize()
		{
			base.Initialize();

			// This is the default! and since this model always hase an active state we can initialize it with this value
			ActiveState.Value = new LocalizedText("Inactive");
			ActiveState.Id = false;

			// typical OnInput alarms (also known as Boolean alarms) have no ShelvingState
			if (ShelvingState != null)
			{
				ShelvingState.SwitchToState(ShelvedStateMachineModel.State.Unshelved);
			}

			// typical OnInput alarms (also known as Boolean alarms) have no LatchedState
			if (LatchedState != null)
			{
				LatchedState.Value = new LocalizedText("Unlatched");
				LatchedState.Id = false;
			}

			// typical OnInput alarms (also known as Boolean alarms) have no OutOfServiceState
			if (OutOfServiceState != null)
			{
				OutOfServiceState.Value = new LocalizedText("In Service");
				OutOfServiceState.Id = false;
			}

			// typical OnInput alarms (also known as Boolean alarms) have no SilenceState
			if (SilenceState != null)
			{
				SilenceState.Value = new LocalizedText("Not Silenced");
				SilenceState.Id = false;
			}

			// typical OnInput alarms (also known as Boolean alarms) have no SuppressedState
			if (SuppressedState != null)
			{
				SuppressedState.Value = new LocalizedText("Unsuppressed");
				SuppressedState.Id = false;
			}
		}

		#region ModelDesign Class

		/// <summary>
		/// Caches the integer field handles that UpdateEvent gets from the event manager, one slot
		/// per event field this model can write. A zero slot makes UpdateEvent request the handle;
		/// a nonzero slot is reused. Instances built from the same template share one cache object.
		/// </summary>
		private class FieldHandle
		{
			public int ActiveState;
			public int ActiveState_EffectiveDisplayName;
			public int ActiveState_EffectiveTransitionTime;
			public int ActiveState_FalseState;
			public int ActiveState_Id;
			public int ActiveState_TransitionTime;
			public int ActiveState_TrueState;
			public int AudibleEnabled;
			public int AudibleSound;
			public int FirstInGroupFlag;
			public int InputNode;
			public int LatchedState;
			public int LatchedState_FalseState;
			public int LatchedState_Id;
			public int LatchedState_TransitionTime;
			public int LatchedState_TrueState;
			public int MaxTimeShelved;
			public int OffDelay;
			public int OnDelay;
			public int OutOfServiceState;
			public int OutOfServiceState_FalseState;
			public int OutOfServiceState_Id;
			public int OutOfServiceState_TransitionTime;
			public int OutOfServiceState_TrueState;
			public int ReAlarmRepeatCount;
			public int ReAlarmTime;
			public int ShelvingState_CurrentState;
			public int ShelvingState_CurrentState_Id;
			public int ShelvingState_LastTransition;
			public int ShelvingState_LastTransition_Id;
			public int ShelvingState_LastTransition_TransitionTime;
			public int ShelvingState_UnshelveTime;
			public int SilenceState;
			public int SilenceState_FalseState;
			public int SilenceState_Id;
			public int SilenceState_TransitionTime;
			public int SilenceState_TrueState;
			public int SuppressedOrShelved;
			public int SuppressedState;
			public int SuppressedState_FalseState;
			public int SuppressedState_Id;
			public int SuppressedState_TransitionTime;
			public int SuppressedState_TrueState;
		}

		#endregion

		#region Protected Members

		/// <summary>
		/// Constructs an instance of the node.
		/// </summary>
		public AlarmConditionModel() : this(null)
		{
		}

		/// <summary>
		/// Constructs an instance of the node.
		/// </summary>
		public AlarmConditionModel(AlarmConditionModel template) : base(template)
		{
			// The handle cache is shared with the template by reference, not copied. If the
			// template has none yet, this instance builds its own on its first UpdateEvent.
			m_FieldHandles = (template != null) ? template.m_FieldHandles : null;

			if (template != null)
			{
				// ActiveState and EnabledState are always copied, so the template must have both.
				// Optional sub-states are copied only when the template has them, each through a
				// copy constructor into a new object.
				this.ActiveState = new TwoStateVariableModel(template.ActiveState);
				if (template.AudibleEnabled.HasValue) { this.AudibleEnabled = template.AudibleEnabled; }
				// The sound bytes are cloned, so later changes to the template's array do not
				// reach this instance.
				if (template.AudibleSound != null) { this.AudibleSound = template.AudibleSound.Clone() as Byte[]; }
				this.EnabledState = new TwoStateVariableModel(template.EnabledState);
				if (template.FirstInGroup != null) { this.FirstInGroup = new AlarmGroupModel(template.FirstInGroup); }
				if (template.FirstInGroupFlag.HasValue) { this.FirstInGroupFlag = template.FirstInGroupFlag; }
				this.InputNode = template.InputNode != null ? template.InputNode.Clone() as NodeId : null;
				if (template.LatchedState != null) { this.LatchedState = new TwoStateVariableModel(template.LatchedState); }
				// Nullable settings are copied only when set. Otherwise they keep their null
				// default, which makes UpdateEvent skip them.
				if (template.MaxTimeShelved.HasValue) { this.MaxTimeShelved = template.MaxTimeShelved; }
				if (template.OffDelay.HasValue) { this.OffDelay = template.OffDelay; }
				if (template.OnDelay.HasValue) { this.OnDelay = template.OnDelay; }
				if (template.OutOfServiceState != null) { this.OutOfServiceState = new TwoStateVariableModel(template.OutOfServiceState); }
				if (template.ReAlarmRepeatCount.HasValue) { this.ReAlarmRepeatCount = template.ReAlarmRepeatCount; }
				if (template.ReAlarmTime.HasValue) { this.ReAlarmTime = template.ReAlarmTime; }
				if (template.ShelvingState != null) { this.ShelvingState = new ShelvedStateMachineModel(template.ShelvingState); }
				if (template.SilenceState != null) { this.SilenceState = new TwoStateVariableModel(template.SilenceState); }
				this.SuppressedOrShelved = template.SuppressedOrShelved;
				if (template.SuppressedState != null) { this.SuppressedState = new TwoStateVariableModel(template.SuppressedState); }
			}
			else
			{
				// Without a template only the two sub-states that are always present are created.
				// Every optional sub-state stays null, which the state methods report as
				// BadNotSupported.
				this.ActiveState = new TwoStateVariableModel();
				this.EnabledState = new TwoStateVariableModel();
			}
		}
		#endregion

		#region InstanceDeclarations

		/// <summary>
		/// The ActiveState.
		/// </summary>
		[UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
		public TwoStateVariableModel ActiveState
		{
			get; set;
		}

		/// <summary>
		/// The AudibleEnabled.
		/// </summary>
		[UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
		public bool? AudibleEnabled
		{
			get { return m_AudibleEnabled; }

			set { this.SetField(ref m_AudibleEnabled, value, "AudibleEnabled"); }
		}

		/// <summary>
		/// The AudibleSound.
		/// </summary>
		[UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
		public byte[] AudibleSound
		{
			get { return m_AudibleSound; }

			set { this.SetField(ref m_AudibleSound, value, "AudibleSound"); }
		}

		/// <summary>
		/// The EnabledState.
		/// </summary>
		[UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
		public new TwoStateVariableModel EnabledState 
		{ 
			// Hides the base property but reads and writes the base storage, so both views refer
			// to the same object. This redeclaration is what carries the UaInstanceDeclaration
			// attribute on this type.
			get
			{ 
				return base.EnabledState;
			}
			set
			{
				base.EnabledState = value;
			}
		}

		/// <summary>
		/// The FirstInGroup.
		/// </summary>
		[UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
		public AlarmGroupModel FirstInGroup
		{
			get; set;
		}

		/// <summary>
		/// The FirstInGroupFlag.
		/// </summary>
		[UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
		public bool? FirstInGroupFlag
		{
			get { return m_FirstInGroupFlag; }

			set { this.SetField(ref m_FirstInGroupFlag, value, "FirstInGroupFlag"); }
		}

		/// <summary>
		/// The InputNode.
		/// </summary>
		[UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
		public NodeId InputNode
		{
			get { return m_InputNode; }

			set { this.SetField(ref m_InputNode, value, "InputNode"); }
		}

		/// <summary>
		/// The LatchedState.
		/// </summary>
		[UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
		public TwoStateVariableModel LatchedState
		{
			get; set;
		}

		/// <summary>
		/// The MaxTimeShelved.
		/// </summary>
		[UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
		public double? MaxTimeShelved
		{
			get { return m_MaxTimeShelved; }

			set { this.SetField(ref m_MaxTimeShelved, value, "MaxTimeShelved"); }
		}

		/// <summary>
		/// The OffDelay.
		/// </summary>
		[UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
		public double? OffDelay
		{
			get { return m_OffDelay; }

			set { this.SetField(ref m_OffDelay, value, "OffDelay"); }
		}

		/// <summary>
		/// The OnDelay.
		/// </summary>
		[UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
		public double? OnDelay
		{
			get { return m_OnDelay; }

			set { this.SetField(ref m_OnDelay, value, "OnDelay"); }
		}

		/// <summary>
		/// The OutOfServiceState.
		/// </summary>
		[UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
		public TwoStateVariableModel OutOfServiceState
		{
			get; set;
		}

		/// <summary>
		/// The ReAlarmRepeatCount.
		/// </summary>
		[UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
		public short? ReAlarmRepeatCount
		{
			get { return m_ReAlarmRepeatCount; }

			set { this.SetField(ref m_ReAlarmRepeatCount, value, "ReAlarmRepeatCount"); }
		}

		/// <summary>
		/// The ReAlarmTime.
		/// </summary>
		[UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
		public double? ReAlarmTime
		{
			get { return m_ReAlarmTime; }

			set { this.SetField(ref m_ReAlarmTime, value, "ReAlarmTime"); }
		}

		/// <summary>
		/// The ShelvingState.
		/// </summary>
		[UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
		public ShelvedStateMachineModel ShelvingState
		{
			// Null for alarms without shelving. Every shelving method then returns
			// BadNotSupported, and UpdateEvent writes no shelving fields.
			get; set;
		}

		/// <summary>
		/// The SilenceState.
		/// </summary>
		[UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
		public TwoStateVariableModel SilenceState
		{
			get; set;
		}

		/// <summary>
		/// The SuppressedOrShelved.
		/// </summary>
		[UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
		public bool SuppressedOrShelved
		{
			get { return m_SuppressedOrShelved; }

			// Within this class it is computed by UpdateSuppressedOrShelved or copied from a
			// template, and UpdateEvent always writes it.
			set { this.SetField(ref m_SuppressedOrShelved, value, "SuppressedOrShelved"); }
		}

		/// <summary>
		/// The SuppressedState.
		/// </summary>
		[UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
		public TwoStateVariableModel SuppressedState
		{
			get; set;
		}
		#endregion

		#region Event Handling

		/// <summary>
		/// Copies this alarm's fields into event e after the base fields. Every field follows one
		/// pattern: create the cached handle if its slot is zero, then set the value only when the
		/// manager reports the field as subscribed. Optional values that are null or empty are
		/// skipped entirely, so no handle is created for them.
		/// </summary>
		public override void UpdateEvent(GenericEvent e)
		{
			base.UpdateEvent(e);

			// The cache is created here when neither a template nor an earlier call supplied one.
			if (m_FieldHandles == null) m_FieldHandles = new FieldHandle();

			// ActiveState is dereferenced without a null check; both constructors create it.
			if (m_FieldHandles.ActiveState == 0) m_FieldHandles.ActiveState = e.Manager.CreateFieldHandle("ActiveState");
			if (e.Manager.IsSubscribed(m_FieldHandles.ActiveState))
			{
				e.Set(m_FieldHandles.ActiveState, this.ActiveState.Value);
			}

			if (!LocalizedText.IsNullOrEmpty(this.ActiveState.EffectiveDisplayName))
			{
				// Nested fields are addressed by a path that ToPath builds from the parent's name
				// and the child's name.
				if (m_FieldHandles.ActiveState_EffectiveDisplayName == 0) m_FieldHandles.ActiveState_EffectiveDisplayName = e.Manager.CreateFieldHandle(e.ToPath("ActiveState", "EffectiveDisplayName"));
				if (e.Manager.IsSubscribed(m_FieldHandles.ActiveState_EffectiveDisplayName))
				{
					e.Set(m_FieldHandles.ActiveState_EffectiveDisplayName, this.ActiveState.EffectiveDisplayName);
				}
			}
			
			if (this.ActiveState.EffectiveTransitionTime != null)
			{
				if (m_FieldHandles.ActiveState_EffectiveTransitionTime == 0) m_FieldHandles.ActiveState_EffectiveTransitionTime = e.Manager.CreateFieldHandle(e.ToPath("ActiveState", "EffectiveTransitionTime"));
				if (e.Manager.IsSubscribed(m_FieldHandles.ActiveState_EffectiveTransitionTime))
				{
					// .Value unwraps the nullable time only after the null test above.
					e.Set(m_FieldHandles.ActiveState_EffectiveTransitionTime, this.ActiveState.EffectiveTransitionTime.Value);
				}
			}
			
			if (!LocalizedText.IsNullOrEmpty(this.ActiveState.FalseState))
			{
				if (m_FieldHandles.ActiveState_FalseState == 0) m_FieldHandles.ActiveState_FalseState = e.Manager.CreateFieldHandle(e.ToPath("ActiveState", "FalseState"));
				if (e.Manager.IsSubscribed(m_FieldHandles.ActiveState_FalseState))
				{
					e.Set(m_FieldHandles.ActiveState_FalseState, this.ActiveState.FalseState);
				}
			}
			
			if (m_FieldHandles.ActiveState_Id == 0) m_FieldHandles.ActiveState_Id = e.Manager.CreateFieldHandle(e.ToPath("ActiveState", "Id"));
			if (e.Manager.IsSubscribed(m_FieldHandles.ActiveState_Id))
			{
				e.Set(m_FieldHandles.ActiveState_Id, this.ActiveState.Id);
			}
			
			if (this.ActiveState.TransitionTime != null)
			{
				if (m_FieldHandles.ActiveState_TransitionTime == 0) m_FieldHandles.ActiveState_TransitionTime = e.Manager.CreateFieldHandle(e.ToPath("ActiveState", "TransitionTime"));
				if (e.Manager.IsSubscribed(m_FieldHandles.ActiveState_TransitionTime))
				{
					e.Set(m_FieldHandles.ActiveState_TransitionTime, this.ActiveState.TransitionTime.Value);
				}
			}
			
			if (!LocalizedText.IsNullOrEmpty(this.ActiveState.TrueState))
			{
				if (m_FieldHandles.ActiveState_TrueState == 0) m_FieldHandles.ActiveState_TrueState = e.Manager.CreateFieldHandle(e.ToPath("ActiveState", "TrueState"));
				if (e.Manager.IsSubscribed(m_FieldHandles.ActiveState_TrueState))
				{
					e.Set(m_FieldHandles.ActiveState_TrueState, this.ActiveState.TrueState);
				}
			}
			
			if (this.AudibleEnabled != null)
			{
				if (m_FieldHandles.AudibleEnabled == 0) m_FieldHandles.AudibleEnabled = e.Manager.CreateFieldHandle("AudibleEnabled");
				if (e.Manager.IsSubscribed(m_FieldHandles.AudibleEnabled))
				{
					e.Set(m_FieldHandles.AudibleEnabled, this.AudibleEnabled.Value);
				}
			}
			
			if (this.AudibleSound != null)
			{
				if (m_FieldHandles.AudibleSound == 0) m_FieldHandles.AudibleSound = e.Manager.CreateFieldHandle("AudibleSound");
				if (e.Manager.IsSubscribed(m_FieldHandles.AudibleSound))
				{
					e.Set(m_FieldHandles.AudibleSound, this.AudibleSound);
				}
			}
			
			if (this.FirstInGroupFlag != null)
			{
				if (m_FieldHandles.FirstInGroupFlag == 0) m_FieldHandles.FirstInGroupFlag = e.Manager.CreateFieldHandle("FirstInGroupFlag");
				if (e.Manager.IsSubscribed(m_FieldHandles.FirstInGroupFlag))
				{
					e.Set(m_FieldHandles.FirstInGroupFlag, this.FirstInGroupFlag.Value);
				}
			}
			
			// Unlike the other optional fields, InputNode has no null test, so it is written even
			// when null.
			if (m_FieldHandles.InputNode == 0) m_FieldHandles.InputNode = e.Manager.CreateFieldHandle("InputNode");
			if (e.Manager.IsSubscribed(m_FieldHandles.InputNode))
			{
				e.Set(m_FieldHandles.InputNode, this.InputNode);
			}

			// Every LatchedState field, its Id included, is skipped for alarms without a latch.
			if (this.LatchedState != null)
			{
				if (m_FieldHandles.LatchedState == 0) m_FieldHandles.LatchedState = e.Manager.CreateFieldHandle("LatchedState");
				if (e.Manager.IsSubscribed(m_FieldHandles.LatchedState))
				{
					e.Set(m_FieldHandles.LatchedState, this.LatchedState.Value);
				}
			
				if (!LocalizedText.IsNullOrEmpty(this.LatchedState.FalseState))
				{
					if (m_FieldHandles.LatchedState_FalseState == 0) m_FieldHandles.LatchedState_FalseState = e.Manager.CreateFieldHandle(e.ToPath("LatchedState", "FalseState"));
					if (e.Manager.IsSubscribed(m_FieldHandles.LatchedState_FalseState))
					{
						e.Set(m_FieldHandles.LatchedState_FalseState, this.LatchedState.FalseState);
					}
				}
			
				if (m_FieldHandles.LatchedState_Id == 0) m_FieldHandles.LatchedState_Id = e.Manager.CreateFieldHandle(e.ToPath("LatchedState", "Id"));
				if (e.Manager.IsSubscribed(m_FieldHandles.LatchedState_Id))
				{
					e.Set(m_FieldHandles.LatchedState_Id, this.LatchedState.Id);
				}
			
				if (this.LatchedState.TransitionTime != null)
				{
					if (m_FieldHandles.LatchedState_TransitionTime == 0) m_FieldHandles.LatchedState_TransitionTime = e.Manager.CreateFieldHandle(e.ToPath("LatchedState", "TransitionTime"));
					if (e.Manager.IsSubscribed(m_FieldHandles.LatchedState_TransitionTime))
					{
						e.Set(m_FieldHandles.LatchedState_TransitionTime, this.LatchedState.TransitionTime.Value);
					}
				}
			
				if (!LocalizedText.IsNullOrEmpty(this.LatchedState.TrueState))
				{
					if (m_FieldHandles.LatchedState_TrueState == 0) m_FieldHandles.LatchedState_TrueState = e.Manager.CreateFieldHandle(e.ToPath("LatchedState", "TrueState"));
					if (e.Manager.IsSubscribed(m_FieldHandles.LatchedState_TrueState))
					{
						e.Set(m_FieldHandles.LatchedState_TrueState, this.LatchedState.TrueState);
					}
				}
			}
			
			if (this.MaxTimeShelved != null)
			{
				if (m_FieldHandles.MaxTimeShelved == 0) m_FieldHandles.MaxTimeShelved = e.Manager.CreateFieldHandle("MaxTimeShelved");
				if (e.Manager.IsSubscribed(m_FieldHandles.MaxTimeShelved))
				{
					e.Set(m_FieldHandles.MaxTimeShelved, this.MaxTimeShelved.Value);
				}
			}
			
			if (this.OffDelay != null)
			{
				if (m_FieldHandles.OffDelay == 0) m_FieldHandles.OffDelay = e.Manager.CreateFieldHandle("OffDelay");
				if (e.Manager.IsSubscribed(m_FieldHandles.OffDelay))
				{
					e.Set(m_FieldHandles.OffDelay, this.OffDelay.Value);
				}
			}
			
			if (this.OnDelay != null)
			{
				if (m_FieldHandles.OnDelay == 0) m_FieldHandles.OnDelay = e.Manager.CreateFieldHandle("OnDelay");
				if (e.Manager.IsSubscribed(m_FieldHandles.OnDelay))
				{
					e.Set(m_FieldHandles.OnDelay, this.OnDelay.Value);
				}
			}

			if (this.OutOfServiceState != null)
			{
				if (m_FieldHandles.OutOfServiceState == 0) m_FieldHandles.OutOfServiceState = e.Manager.CreateFieldHandle("OutOfServiceState");
				if (e.Manager.IsSubscribed(m_FieldHandles.OutOfServiceState))
				{
					e.Set(m_FieldHandles.OutOfServiceState, this.OutOfServiceState.Value);
				}
			
				if (!LocalizedText.IsNullOrEmpty(this.OutOfServiceState.FalseState))
				{
					if (m_FieldHandles.OutOfServiceState_FalseState == 0) m_FieldHandles.OutOfServiceState_FalseState = e.Manager.CreateFieldHandle(e.ToPath("OutOfServiceState", "FalseState"));
					if (e.Manager.IsSubscribed(m_FieldHandles.OutOfServiceState_FalseState))
					{
						e.Set(m_FieldHandles.OutOfServiceState_FalseState, this.OutOfServiceState.FalseState);
					}
				}
			
				if (m_FieldHandles.OutOfServiceState_Id == 0) m_FieldHandles.OutOfServiceState_Id = e.Manager.CreateFieldHandle(e.ToPath("OutOfServiceState", "Id"));
				if (e.Manager.IsSubscribed(m_FieldHandles.OutOfServiceState_Id))
				{
					e.Set(m_FieldHandles.OutOfServiceState_Id, this.OutOfServiceState.Id);
				}
			
				if (this.OutOfServiceState.TransitionTime != null)
				{
					if (m_FieldHandles.OutOfServiceState_TransitionTime == 0) m_FieldHandles.OutOfServiceState_TransitionTime = e.Manager.CreateFieldHandle(e.ToPath("OutOfServiceState", "TransitionTime"));
					if (e.Manager.IsSubscribed(m_FieldHandles.OutOfServiceState_TransitionTime))
					{
						e.Set(m_FieldHandles.OutOfServiceState_TransitionTime, this.OutOfServiceState.TransitionTime.Value);
					}
				}
			
				if (!LocalizedText.IsNullOrEmpty(this.OutOfServiceState.TrueState))
				{
					if (m_FieldHandles.OutOfServiceState_TrueState == 0) m_FieldHandles.OutOfServiceState_TrueState = e.Manager.CreateFieldHandle(e.ToPath("OutOfServiceState", "TrueState"));
					if (e.Manager.IsSubscribed(m_FieldHandles.OutOfServiceState_TrueState))
					{
						e.Set(m_FieldHandles.OutOfServiceState_TrueState, this.OutOfServiceState.TrueState);
					}
				}
			}
			
			if (this.ReAlarmRepeatCount != null)
			{
				if (m_FieldHandles.ReAlarmRepeatCount == 0) m_FieldHandles.ReAlarmRepeatCount = e.Manager.CreateFieldHandle("ReAlarmRepeatCount");
				if (e.Manager.IsSubscribed(m_FieldHandles.ReAlarmRepeatCount))
				{
					e.Set(m_FieldHandles.ReAlarmRepeatCount, this.ReAlarmRepeatCount.Value);
				}
			}
			
			if (this.ReAlarmTime != null)
			{
				if (m_FieldHandles.ReAlarmTime == 0) m_FieldHandles.ReAlarmTime = e.Manager.CreateFieldHandle("ReAlarmTime");
				if (e.Manager.IsSubscribed(m_FieldHandles.ReAlarmTime))
				{
					e.Set(m_FieldHandles.ReAlarmTime, this.ReAlarmTime.Value);
				}
			}
			
			if (this.ShelvingState != null)
			{
				if (m_FieldHandles.ShelvingState_CurrentState == 0) m_FieldHandles.ShelvingState_CurrentState = e.Manager.CreateFieldHandle(e.ToPath("ShelvingState", "CurrentState"));
				if (e.Manager.IsSubscribed(m_FieldHandles.ShelvingState_CurrentState))
				{
					e.Set(m_FieldHandles.ShelvingState_CurrentState, this.ShelvingState.CurrentState.Value);
				}
			
				// CurrentState.Id and the LastTransition members use paths three names deep.
				if (m_FieldHandles.ShelvingState_CurrentState_Id == 0) m_FieldHandles.ShelvingState_CurrentState_Id = e.Manager.CreateFieldHandle(e.ToPath("ShelvingState", "CurrentState", "Id"));
				if (e.Manager.IsSubscribed(m_FieldHandles.ShelvingState_CurrentState_Id))
				{
					e.Set(m_FieldHandles.ShelvingState_CurrentState_Id, this.ShelvingState.CurrentState.Id);
				}
			
				if (this.ShelvingState.LastTransition != null)
				{
					if (m_FieldHandles.ShelvingState_LastTransition == 0) m_FieldHandles.ShelvingState_LastTransition = e.Manager.CreateFieldHandle(e.ToPath("ShelvingState", "LastTransition"));
					if (e.Manager.IsSubscribed(m_FieldHandles.ShelvingState_LastTransition))
					{
						e.Set(m_FieldHandles.ShelvingState_LastTransition, this.ShelvingState.LastTransition.Value);
					}
			
					if (m_FieldHandles.ShelvingState_LastTransition_Id == 0) m_FieldHandles.ShelvingState_LastTransition_Id = e.Manager.CreateFieldHandle(e.ToPath("ShelvingState", "LastTransition", "Id"));
					if (e.Manager.IsSubscribed(m_FieldHandles.ShelvingState_LastTransition_Id))
					{
						e.Set(m_FieldHandles.ShelvingState_LastTransition_Id, this.ShelvingState.LastTransition.Id);
					}
			
					if (this.ShelvingState.LastTransition.TransitionTime != null)
					{
						if (m_FieldHandles.ShelvingState_LastTransition_TransitionTime == 0) m_FieldHandles.ShelvingState_LastTransition_TransitionTime = e.Manager.CreateFieldHandle(e.ToPath("ShelvingState", "LastTransition", "TransitionTime"));
						if (e.Manager.IsSubscribed(m_FieldHandles.ShelvingState_LastTransition_TransitionTime))
						{
							e.Set(m_FieldHandles.ShelvingState_LastTransition_TransitionTime, this.ShelvingState.LastTransition.TransitionTime.Value);
						}
					}
				}

				// UnshelveTime is written whenever ShelvingState exists, without its own null
				// test.
				if (m_FieldHandles.ShelvingState_UnshelveTime == 0) m_FieldHandles.ShelvingState_UnshelveTime = e.Manager.CreateFieldHandle(e.ToPath("ShelvingState", "UnshelveTime"));
				if (e.Manager.IsSubscribed(m_FieldHandles.ShelvingState_UnshelveTime))
				{
					e.Set(m_FieldHandles.ShelvingState_UnshelveTime, this.ShelvingState.UnshelveTime);
				}
			}
			
			if (this.SilenceState != null)
			{
				if (m_FieldHandles.SilenceState == 0) m_FieldHandles.SilenceState = e.Manager.CreateFieldHandle("SilenceState");
				if (e.Manager.IsSubscribed(m_FieldHandles.SilenceState))
				{
					e.Set(m_FieldHandles.SilenceState, this.SilenceState.Value);
				}
			
				if (!LocalizedText.IsNullOrEmpty(this.SilenceState.FalseState))
				{
					if (m_FieldHandles.SilenceState_FalseState == 0) m_FieldHandles.SilenceState_FalseState = e.Manager.CreateFieldHandle(e.ToPath("SilenceState", "FalseState"));
					if (e.Manager.IsSubscribed(m_FieldHandles.SilenceState_FalseState))
					{
						e.Set(m_FieldHandles.SilenceState_FalseState, this.SilenceState.FalseState);
					}
				}
			
				if (m_FieldHandles.SilenceState_Id == 0) m_FieldHandles.SilenceState_Id = e.Manager.CreateFieldHandle(e.ToPath("SilenceState", "Id"));
				if (e.Manager.IsSubscribed(m_FieldHandles.SilenceState_Id))
				{
					e.Set(m_FieldHandles.SilenceState_Id, this.SilenceState.Id);
				}
			
				if (this.SilenceState.TransitionTime != null)
				{
					if (m_FieldHandles.SilenceState_TransitionTime == 0) m_FieldHandles.SilenceState_TransitionTime = e.Manager.CreateFieldHandle(e.ToPath("SilenceState", "TransitionTime"));
					if (e.Manager.IsSubscribed(m_FieldHandles.SilenceState_TransitionTime))
					{
						e.Set(m_FieldHandles.SilenceState_TransitionTime, this.SilenceState.TransitionTime.Value);
					}
				}
			
				if (!LocalizedText.IsNullOrEmpty(this.SilenceState.TrueState))
				{
					if (m_FieldHandles.SilenceState_TrueState == 0) m_FieldHandles.SilenceState_TrueState = e.Manager.CreateFieldHandle(e.ToPath("SilenceState", "TrueState"));
					if (e.Manager.IsSubscribed(m_FieldHandles.SilenceState_TrueState))
					{
						e.Set(m_FieldHandles.SilenceState_TrueState, this.SilenceState.TrueState);
					}
				}
			}


			// SuppressedOrShelved is a plain bool, so it is always written, false included.
			if (m_FieldHandles.SuppressedOrShelved == 0) m_FieldHandles.SuppressedOrShelved = e.Manager.CreateFieldHandle("SuppressedOrShelved");
			if (e.Manager.IsSubscribed(m_FieldHandles.SuppressedOrShelved))
			{
				e.Set(m_FieldHandles.SuppressedOrShelved, this.SuppressedOrShelved);
			}
			
			if (this.SuppressedState != null)
			{
				if (m_FieldHandles.SuppressedState == 0) m_FieldHandles.SuppressedState = e.Manager.CreateFieldHandle("SuppressedState");
				if (e.Manager.IsSubscribed(m_FieldHandles.SuppressedState))
				{
					e.Set(m_FieldHandles.SuppressedState, this.SuppressedState.Value);
				}
			
				if (!LocalizedText.IsNullOrEmpty(this.SuppressedState.FalseState))
				{
					if (m_FieldHandles.SuppressedState_FalseState == 0) m_FieldHandles.SuppressedState_FalseState = e.Manager.CreateFieldHandle(e.ToPath("SuppressedState", "FalseState"));
					if (e.Manager.IsSubscribed(m_FieldHandles.SuppressedState_FalseState))
					{
						e.Set(m_FieldHandles.SuppressedState_FalseState, this.SuppressedState.FalseState);
					}
				}
			
				if (m_FieldHandles.SuppressedState_Id == 0) m_FieldHandles.SuppressedState_Id = e.Manager.CreateFieldHandle(e.ToPath("SuppressedState", "Id"));
				if (e.Manager.IsSubscribed(m_FieldHandles.SuppressedState_Id))
				{
					e.Set(m_FieldHandles.SuppressedState_Id, this.SuppressedState.Id);
				}
			
				if (this.SuppressedState.TransitionTime != null)
				{
					if (m_FieldHandles.SuppressedState_TransitionTime == 0) m_FieldHandles.SuppressedState_TransitionTime = e.Manager.CreateFieldHandle(e.ToPath("SuppressedState", "TransitionTime"));
					if (e.Manager.IsSubscribed(m_FieldHandles.SuppressedState_TransitionTime))
					{
						e.Set(m_FieldHandles.SuppressedState_TransitionTime, this.SuppressedState.TransitionTime.Value);
					}
				}
			
				if (!LocalizedText.IsNullOrEmpty(this.SuppressedState.TrueState))
				{
					if (m_FieldHandles.SuppressedState_TrueState == 0) m_FieldHandles.SuppressedState_TrueState = e.Manager.CreateFieldHandle(e.ToPath("SuppressedState", "TrueState"));
					if (e.Manager.IsSubscribed(m_FieldHandles.SuppressedState_TrueState))
					{
						e.Set(m_FieldHandles.SuppressedState_TrueState, this.SuppressedState.TrueState);
					}
				}
			}
		}
		#endregion

		#region Private Fields
		private AutoAcknowledgeMode m_autoAcknowledgeMode;
		private bool? m_AudibleEnabled;
		private byte[] m_AudibleSound;
		private bool? m_FirstInGroupFlag;
		private NodeId m_InputNode;
		private double? m_MaxTimeShelved;
		private double? m_OffDelay;
		private double? m_OnDelay;
		private short? m_ReAlarmRepeatCount;
		private double? m_ReAlarmTime;
		private bool m_SuppressedOrShelved;
		/// <summary>
		/// The handle cache for UpdateEvent. It may be the same object as in other instances built
		/// from one template; see the constructor.
		/// </summary>
		private FieldHandle m_FieldHandles;
		#endregion
		
		#region Method Dispatcher
		
		/// <summary>
		/// Gets the method dispatcher for the Object.
		/// </summary>
		public override CallMethodEventHandler GetMethodDispatcher(RequestContext context, NodeId objectId, NodeId methodId)
		{
			// The same dispatcher is returned for every object and method id. The handler is
			// chosen inside DispatchMethod by MethodDeclarationId.
			return DispatchMethod;
		}
		/// <summary>
		/// Gets the async method dispatcher for the Object.
		/// </summary>
		public override CallAsyncMethodEventHandler GetAsyncMethodDispatcher(RequestContext context, NodeId objectId, NodeId methodId)
		{
			// As with the synchronous dispatcher, the ids are ignored here and matched inside
			// DispatchMethodAsync.
			return DispatchMethodAsync;
		}

		/// <summary>
		/// Called when a Method is called and the Node is an Object.
		/// </summary>
		public override StatusCode DispatchMethod(
			RequestContext context,
			MethodHandle methodHandle,
			IList<Variant> inputArguments,
			List<StatusCode> inputArgumentResults,
			List<Variant> outputArguments)
		{
			// An external ConditionMethods implementation takes precedence. This object itself is
			// tried only when that one is missing or does not implement the interface.
			IAlarmConditionMethods service = ConditionMethods as IAlarmConditionMethods;
			if (service == null) service = this as IAlarmConditionMethods;

			if (service == null)
			{
				// This return comes before the base call at the end, so a missing service also
				// refuses the method ids the base would handle.
				return StatusCodes.BadUserAccessDenied;
			}

			// Each branch handles one declared method id and returns. Ids not matched here fall
			// through to the base dispatcher.
			if (methodHandle.MethodDeclarationId == MethodIds.AlarmConditionType_GetGroupMemberships)
			{
				NodeId[] groups = null;
				StatusCode statusCode = service.GetGroupMemberships(context, this, out groups);
				if (statusCode.IsGood())
				{
					// The indexer needs outputArguments to already hold at least one element.
					// Groups are written only for a good status.
					outputArguments[0] = new Variant(groups);
				}

				return statusCode;
			}
			if (methodHandle.MethodDeclarationId == MethodIds.AlarmConditionType_PlaceInService)
			{
				StatusCode statusCode = service.PlaceInService(context, this);

				return statusCode;
			}

			if (methodHandle.MethodDeclarationId == MethodIds.AlarmConditionType_PlaceInService2)
			{
				// Methods ending in 2 take one argument, read from inputArguments[0] and converted
				// to LocalizedText; their counterparts take none.
				StatusCode statusCode = service.PlaceInService2(context, this, inputArguments[0].ToLocalizedText());

				return statusCode;
			}

			if (methodHandle.MethodDeclarationId == MethodIds.AlarmConditionType_RemoveFromService)
			{
				StatusCode statusCode = service.RemoveFromService(context, this);

				return statusCode;
			}

			if (methodHandle.MethodDeclarationId == MethodIds.AlarmConditionType_RemoveFromService2)
			{
				StatusCode statusCode = service.RemoveFromService2(context, this, inputArguments[0].ToLocalizedText());

				return statusCode;
			}

			if (methodHandle.MethodDeclarationId == MethodIds.AlarmConditionType_Reset)
			{
				StatusCode statusCode = service.Reset(context, this);

				return statusCode;
			}

			if (methodHandle.MethodDeclarationId == MethodIds.AlarmConditionType_Reset2)
			{
				StatusCode statusCode = service.Reset2(context, this, inputArguments[0].ToLocalizedText());

				return statusCode;
			}

			if (methodHandle.MethodDeclarationId == MethodIds.AlarmConditionType_Silence)
			{
				StatusCode statusCode = service.Silence(context, this);

				return statusCode;
			}

			if (methodHandle.MethodDeclarationId == MethodIds.AlarmConditionType_Suppress)
			{
				StatusCode statusCode = service.Suppress(context, this);

				return statusCode;
			}

			if (methodHandle.MethodDeclarationId == MethodIds.AlarmConditionType_Suppress2)
			{
				StatusCode statusCode = service.Suppress2(context, this, inputArguments[0].ToLocalizedText());

				return statusCode;
			}

			if (methodHandle.MethodDeclarationId == MethodIds.AlarmConditionType_Unsuppress)
			{
				StatusCode statusCode = service.Unsuppress(context, this);

				return statusCode;
			}

			if (methodHandle.MethodDeclarationId == MethodIds.AlarmConditionType_Unsuppress2)
			{
				StatusCode statusCode = service.Unsuppress2(context, this, inputArguments[0].ToLocalizedText());

				return statusCode;
			}

			return base.DispatchMethod(context, methodHandle, inputArguments, inputArgumentResults, outputArguments);
		}

		/// <summary>
		/// Called when a Method is called and the Node is an Object.
		/// </summary>
		public override async Task<CallMethodResult> DispatchMethodAsync(RequestContext context, MethodHandle methodHandle, IList<Variant> inputArguments)
		{
			// Same lookup as in DispatchMethod, but against the async interface and the
			// ConditionAsyncMethods property.
			var service = ConditionAsyncMethods as IAlarmConditionAsyncMethods ?? this as IAlarmConditionAsyncMethods;

			// Both collections start empty and this method never adds input argument results.
			// Outputs are appended with Add, unlike the indexed write in DispatchMethod.
			StatusCodeCollection inputArgumentResults = new StatusCodeCollection();
			VariantCollection outputArguments = new VariantCollection();

			StatusCode statusCode;

			if (service == null)
			{
				// Here a missing service gives BadNotImplemented, whereas DispatchMethod returns
				// BadUserAccessDenied in the same case.
				return new CallMethodResult() { StatusCode = StatusCodes.BadNotImplemented, InputArgumentResults = inputArgumentResults, OutputArguments = outputArguments };
			}

			if (methodHandle.MethodDeclarationId == MethodIds.AlarmConditionType_GetGroupMemberships)
			{
				// Every awaited call passes the request's cancellation token and uses
				// ConfigureAwait(false), so its continuation does not need the captured context.
				GetGroupMembershipsAsyncResult result = await service.GetGroupMembershipsAsync(context, this, context.CancellationToken).ConfigureAwait(false);
				statusCode = result.StatusCode;
				if (statusCode.IsGood())
				{
					outputArguments.Add(new Variant(result.Groups));
				}
				return new CallMethodResult() { StatusCode = statusCode, InputArgumentResults = inputArgumentResults, OutputArguments = outputArguments };
			}
			if (methodHandle.MethodDeclarationId == MethodIds.AlarmConditionType_PlaceInService)
			{
				statusCode = await service.PlaceInServiceAsync(context, this, context.CancellationToken).ConfigureAwait(false);

				return new CallMethodResult() { StatusCode = statusCode, InputArgumentResults = inputArgumentResults, OutputArguments = outputArguments };
			}

			if (methodHandle.MethodDeclarationId == MethodIds.AlarmConditionType_PlaceInService2)
			{
				statusCode = await service.PlaceInService2Async(context, this, inputArguments[0].ToLocalizedText(), context.CancellationToken).ConfigureAwait(false);

				return new CallMethodResult() { StatusCode = statusCode, InputArgumentResults = inputArgumentResults, OutputArguments = outputArguments };
			}

			if (methodHandle.MethodDeclarationId == MethodIds.AlarmConditionType_RemoveFromService)
			{
				statusCode = await service.RemoveFromServiceAsync(context, this, context.CancellationToken).ConfigureAwait(false);

				return new CallMethodResult() { StatusCode = statusCode, InputArgumentResults = inputArgumentResults, OutputArguments = outputArguments };
			}

			if (methodHandle.MethodDeclarationId == MethodIds.AlarmConditionType_RemoveFromService2)
			{
				statusCode = await service.RemoveFromService2Async(context, this, inputArguments[0].ToLocalizedText(), context.CancellationToken).ConfigureAwait(false);

				return new CallMethodResult() { StatusCode = statusCode, InputArgumentResults = inputArgumentResults, OutputArguments = outputArguments };
			}

			if (methodHandle.MethodDeclarationId == MethodIds.AlarmConditionType_Reset)
			{
				statusCode = await service.ResetAsync(context, this, context.CancellationToken).ConfigureAwait(false);

				return new CallMethodResult() { StatusCode = statusCode, InputArgumentResults = inputArgumentResults, OutputArguments = outputArguments };
			}

			if (methodHandle.MethodDeclarationId == MethodIds.AlarmConditionType_Reset2)
			{
				statusCode = await service.Reset2Async(context, this, inputArguments[0].ToLocalizedText(), context.CancellationToken).ConfigureAwait(false);

				return new CallMethodResult() { StatusCode = statusCode, InputArgumentResults = inputArgumentResults, OutputArguments = outputArguments };
			}

			if (methodHandle.MethodDeclarationId == MethodIds.AlarmConditionType_Silence)
			{
				statusCode = await service.SilenceAsync(context, this, context.CancellationToken).ConfigureAwait(false);

				return new CallMethodResult() { StatusCode = statusCode, InputArgumentResults = inputArgumentResults, OutputArguments = outputArguments };
			}

			if (methodHandle.MethodDeclarationId == MethodIds.AlarmConditionType_Suppress)
			{
				statusCode = await service.SuppressAsync(context, this, context.CancellationToken).ConfigureAwait(false);

				return new CallMethodResult() { StatusCode = statusCode, InputArgumentResults = inputArgumentResults, OutputArguments = outputArguments };
			}

			if (methodHandle.MethodDeclarationId == MethodIds.AlarmConditionType_Suppress2)
			{
				statusCode = await service.Suppress2Async(context, this, inputArguments[0].ToLocalizedText(), context.CancellationToken).ConfigureAwait(false);

				return new CallMethodResult() { StatusCode = statusCode, InputArgumentResults = inputArgumentResults, OutputArguments = outputArguments };
			}

			if (methodHandle.MethodDeclarationId == MethodIds.AlarmConditionType_Unsuppress)
			{
				statusCode = await service.UnsuppressAsync(context, this, context.CancellationToken).ConfigureAwait(false);

				return new CallMethodResult() { StatusCode = statusCode, InputArgumentResults = inputArgumentResults, OutputArguments = outputArguments };
			}

			if (methodHandle.MethodDeclarationId == MethodIds.AlarmConditionType_Unsuppress2)
			{
				statusCode = await service.Unsuppress2Async(context, this, inputArguments[0].ToLocalizedText(), context.CancellationToken).ConfigureAwait(false);

				return new CallMethodResult() { StatusCode = statusCode, InputArgumentResults = inputArgumentResults, OutputArguments = outputArguments };
			}

			// Any id not matched above is passed to the base dispatcher unchanged.
			return await base.DispatchMethodAsync(context, methodHandle, inputArguments).ConfigureAwait(false);
		}
		#region Async Methods

		/// <summary>
		/// IAlarmConditionAsyncMethods.GetGroupMemberships
		/// </summary>
		public struct GetGroupMembershipsAsyncResult
		{
			/// <summary>
			/// Holds the status of an async GetGroupMemberships call together with its group ids.
			/// DispatchMethodAsync reads Groups only when the status is good.
			/// </summary>
			public StatusCode StatusCode;
			public NodeId[] Groups;
		}

		#endregion

		#endregion
	}
	#endregion
}
