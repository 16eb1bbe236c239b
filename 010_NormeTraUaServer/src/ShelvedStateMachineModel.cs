/*
 * Models an alarm's shelving state machine with three states, Unshelved, TimedShelved and
 * OneShotShelved, and six transitions between them. SwitchToState changes state by working out the
 * transition from GetTransitions and writing InternalState and then InternalTransition. It then
 * raises Switched. The setters of those two properties mirror each value into the inherited
 * CurrentState and LastTransition variables, using the static name and node id tables. Method
 * calls arriving through IMethodDispatcher are routed by method declaration id to six shelve and
 * unshelve operations. These are handled by an implementation set on a property or, failing that,
 * by this object if it implements the interface.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using NormeTra.UaBase;
using NormeTra.UaServer;

namespace NormeTra.UaServer
{
    /// <summary>
    /// Stores an instance of the ShelvedStateMachine ObjectType.
    /// </summary>
    [UaTypeDefinition(NodeId = 2929, NamespaceUri = "http://opcfoundation.org/UA/")]
    public class ShelvedStateMachineModel : FiniteStateMachineModel, IMethodDispatcher
    {
        #region Private Fields
        /// <summary>
        /// Only stored and exposed through ParentAlarm; the template constructor does not copy it.
        /// </summary>
        private AlarmConditionModel m_parentAlarm;
        private double m_UnshelveTime;
        /// <summary>
        /// Null means no state is active. Writing it through InternalState keeps CurrentState in
        /// step; assigning the field directly skips that mirroring.
        /// </summary>
        protected State? m_state;
        /// <summary>
        /// Null means no transition is recorded; like m_state it is mirrored into LastTransition
        /// only when written through InternalTransition.
        /// </summary>
        protected Transition? m_transition;
        #endregion

        #region Public Properties

        /// <summary>
        /// The parent alarm of this shelved state machine instance.
        /// </summary>
        public AlarmConditionModel ParentAlarm
        {
            get { return m_parentAlarm; }
            set { SetField(ref m_parentAlarm, value, nameof(ParentAlarm)); }
        }
        #endregion

        #region Constructors

        /// <summary>
        /// Initializes the object with its default attribute values.
        /// </summary>
        public ShelvedStateMachineModel() : this(null)
        {
        }

        /// <summary>
        /// Initializes the instance with a template.
        /// </summary>
        public ShelvedStateMachineModel(ShelvedStateMachineModel template, DummyArgument dummy = null) :base(template)
        {
            // This constructor copies only UnshelveTime; ParentAlarm, the internal state and
            // transition and the method implementation properties start empty.
            if (template!= null)
            {
                this.UnshelveTime = template.UnshelveTime;
            }
        }
        #endregion

        #region Public Properties

        /// <summary>
        /// The time remaining of a timed shelve in milliseconds.
        /// </summary>
        [UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
        public double UnshelveTime
        {
            get { return m_UnshelveTime; }

            set
            {
                SetField(ref m_UnshelveTime, value, nameof(UnshelveTime));
            }
        }

        /// <summary>
        /// The internal state of the shelving state machine.
        /// </summary>
        public State? InternalState
        {
            get => m_state;
            protected set
            {
                m_state = value;
                // When the inherited CurrentState variable is absent only the field changes.
                if (CurrentState != null)
                {
                    if (m_state != null)
                    {
                        // For TimedShelved this writes Value from the text "TimedShelved", Number
                        // 2, Name "TimedShelved", Id
                        // ObjectIds.ShelvedStateMachineType_TimedShelved and a Good status on
                        // Value; a value with no table entry gets null Name and Id from the
                        // lookups.
                        var stateuint = m_state.Value;

                        CurrentState.Value = GetLocalizedText(stateuint);
                        CurrentState.Number = (uint)stateuint;
                        CurrentState.Name = GetName(stateuint);
                        CurrentState.Id = GetNodeId(stateuint);
                        CurrentState.SetStatusCode("Value", StatusCodes.Good);
                    }
                    else
                    {
                        // With no state every field is cleared and Value is marked
                        // BadStateNotActive.
                        CurrentState.Value = null;
                        CurrentState.Name = null;
                        CurrentState.Number = null;
                        CurrentState.Id = null;
                        CurrentState.SetStatusCode("Value", StatusCodes.BadStateNotActive);
                    }
                }
            }
        }

        /// <summary>
        /// The last transition of this instance.
        /// </summary>
        public Transition? InternalTransition
        {
            get => m_transition;
            protected set
            {
                m_transition = value;
                // Same pattern as InternalState but without a status code; skipped entirely when
                // LastTransition is absent.
                if (LastTransition != null)
                {
                    if (m_transition != null)
                    {
                        var transitionuint = m_transition.Value;

                        LastTransition.Value = GetLocalizedText(transitionuint);
                        LastTransition.Number = (uint)transitionuint;
                        // Stamped with the current UTC time on every non-null assignment, even
                        // when the same transition is set again.
                        LastTransition.TransitionTime = DateTime.UtcNow;
                        LastTransition.Name = GetName(transitionuint);
                        LastTransition.Id = GetNodeId(transitionuint);
                    }
                    else
                    {
                        // A null transition clears all five fields, the transition time included.
                        LastTransition.Value = null;
                        LastTransition.Name = null;
                        LastTransition.Number = null;
                        LastTransition.Id = null;
                        LastTransition.TransitionTime = null;
                    }
                }
            }
        }

        /// <summary>
        /// The possible states of the object.
        /// </summary>
        public enum State : uint
        {
            /// <summary>
            /// These numbers are what CurrentState.Number reports, and they are the digits the
            /// Transition values are built from.
            /// </summary>
            Unshelved = 1,
            TimedShelved = 2,
            OneShotShelved = 3,
        }

        /// <summary>
        /// The possible transitions of the object.
        /// </summary>
        public enum Transition : uint
        {
            /// <summary>
            /// Each value is the source state's number followed by the target's, for example 32 is
            /// OneShotShelved (3) to TimedShelved (2); this number is written to
            /// LastTransition.Number.
            /// </summary>
            OneShotShelvedToTimedShelved = 32,
            OneShotShelvedToUnshelved = 31,
            TimedShelvedToOneShotShelved = 23,
            TimedShelvedToUnshelved = 21,
            UnshelvedToOneShotShelved = 13,
            UnshelvedToTimedShelved = 12,
        }

        #endregion

        #region StateMachineExtension

        /// <summary>
        /// Raised when the state machine switches to another state.
        /// </summary>
        public event EventHandler<StateMachineEventArgs<State?, Transition?>> Switched;

        /// <summary>
        /// Raises the Switched event.
        /// </summary>
        public void RaiseSwitchedEvent(State? oldState, State? state, Transition? transition)
        {
            // Event arguments are only allocated when at least one handler is attached.
            if (Switched != null)
            {
                var envet = new StateMachineEventArgs<State?, Transition?>(oldState, state, transition);
                Switched?.Invoke(this, envet);
            }
        }

        /// <summary>
        /// Switches to another state optionally detecting the transition.
        /// </summary>
        public virtual void SwitchToState(State? state, Transition? transition = null)
        {
            // Captured before the setters run so the event can report the previous state.
            var oldState = InternalState;

            // If either side is null the caller's transition is kept as given without any check,
            // and it may itself be null.
            if (oldState != null && state != null)
            {
                // Evaluated lazily; the pair is only enumerated when FirstOrDefault runs below.
                var availableTransitions = GetTransitions(oldState.Value, state.Value);

                if (transition != null)
                {
                    // A requested transition that is not legal for this pair filters the sequence
                    // down to empty.
                    availableTransitions = availableTransitions.Where(t => t == transition.Value);
                }

                // The cast to nullable makes an empty sequence give null rather than
                // default(Transition), which is 0 and no member. Example: TimedShelved to
                // Unshelved with no transition given yields TimedShelvedToUnshelved (21);
                // Unshelved to Unshelved yields null.
                transition = availableTransitions.Cast<Transition?>().FirstOrDefault();
            }

            // State is written before the transition, and both before the event, so handlers see
            // CurrentState and LastTransition already updated.
            InternalState = state;
            InternalTransition = transition;

            // Raised even when no legal transition was found, in which case the transition
            // argument is null.
            RaiseSwitchedEvent(oldState, state, transition);
        }

        #endregion

        #region Static Members
        /// <summary>
        /// Returns the transitions that are possible between two state.
        /// </summary>
        public static IEnumerable<Transition> GetTransitions(State oldState, State newState)
        {
            // Yields at most one transition per pair; equal states or an old state outside the
            // enum yield nothing.
            switch (oldState)
            {
                case State.Unshelved:
                    if (newState == State.OneShotShelved) { yield return Transition.UnshelvedToOneShotShelved; }
                    if (newState == State.TimedShelved) { yield return Transition.UnshelvedToTimedShelved; }
                    break;
                case State.TimedShelved:
                    if (newState == State.OneShotShelved) { yield return Transition.TimedShelvedToOneShotShelved; }
                    if (newState == State.Unshelved) { yield return Transition.TimedShelvedToUnshelved; }
                    break;
                case State.OneShotShelved:
                    if (newState == State.TimedShelved) { yield return Transition.OneShotShelvedToTimedShelved; }
                    if (newState == State.Unshelved) { yield return Transition.OneShotShelvedToUnshelved; }
                    break;
                default: yield break;
            }
        }

        /// <summary>
        /// Returns the localized text of the state.
        /// </summary>
        public static LocalizedText GetLocalizedText(State state)
        {
            // For a value outside the enum, ToString returns its number as digits, so such a state
            // still gets a text.
            string text = state.ToString();
            return new LocalizedText(text, "", text);
        }

        /// <summary>
        /// Returns the browse name of the state.
        /// </summary>
        public static QualifiedName GetName(State state)
        {
            // Returns null for a value without a table entry, such as (State)0, and the
            // InternalState setter then writes that null into CurrentState.Name.
            if (s_stateNames.TryGetValue(state, out QualifiedName value))
            {
                return value;
            }
            return null;
        }

        /// <summary>
        /// Returns the nodeId of the state.
        /// </summary>
        public static NodeId GetNodeId(State state)
        {
            // Null for unknown states, which leaves CurrentState.Id null in the InternalState
            // setter.
            if (s_stateNodeIds.TryGetValue(state, out NodeId value))
            {
                return value;
            }
            return null;
        }

        /// <summary>
        /// Returns the localized text of the transition.
        /// </summary>
        public static LocalizedText GetLocalizedText(Transition transition)
        {
            // Like the state overload, the text is the enum member name, or digits for an
            // undefined value.
            string text = transition.ToString();
            return new LocalizedText(text, "", text);
        }

        /// <summary>
        /// Returns the browse name of the transition.
        /// </summary>
        public static QualifiedName GetName(Transition transition)
        {
            // Null for an unknown transition, which leaves LastTransition.Name null in the
            // InternalTransition setter.
            if (s_transitionNames.TryGetValue(transition, out QualifiedName value))
            {
                return value;
            }
            return null;
        }

        /// <summary>
        /// Returns the node id of the transition.
        /// </summary>
        public static NodeId GetNodeId(Transition transition)
        {
            if (s_transitionNodeIds.TryGetValue(transition, out NodeId value))
            {
                return value;
            }
            return null;
        }

        /// <summary>
        /// Stores the browse names for the state of this object.
        /// </summary>
        private static readonly IDictionary<State, QualifiedName> s_stateNames = new Dictionary<State, QualifiedName>()
        {
            { State.Unshelved, "Unshelved" },
            { State.TimedShelved, "TimedShelved" },
            { State.OneShotShelved, "OneShotShelved" }
        };

        /// <summary>
        /// Stores the nodeIds for the state of this object.
        /// </summary>
        private static readonly IDictionary<State, NodeId> s_stateNodeIds = new Dictionary<State, NodeId>()
        {
            { State.Unshelved, ObjectIds.ShelvedStateMachineType_Unshelved },
            { State.TimedShelved, ObjectIds.ShelvedStateMachineType_TimedShelved },
            { State.OneShotShelved, ObjectIds.ShelvedStateMachineType_OneShotShelved }
        };

        /// <summary>
        /// Stores the browse names for the transition of this object.
        /// </summary>
        private static readonly IDictionary<Transition, QualifiedName> s_transitionNames = new Dictionary<Transition, QualifiedName>()
        {
            { Transition.OneShotShelvedToTimedShelved, "OneShotShelvedToTimedShelved" },
            { Transition.OneShotShelvedToUnshelved, "OneShotShelvedToUnshelved" },
            { Transition.TimedShelvedToOneShotShelved, "TimedShelvedToOneShotShelved" },
            { Transition.TimedShelvedToUnshelved, "TimedShelvedToUnshelved" },
            { Transition.UnshelvedToOneShotShelved, "UnshelvedToOneShotShelved" },
            { Transition.UnshelvedToTimedShelved, "UnshelvedToTimedShelved" }
        };

        /// <summary>
        /// Stores the nodeIds for the transition of this object.
        /// </summary>
        private static readonly IDictionary<Transition, NodeId> s_transitionNodeIds = new Dictionary<Transition, NodeId>()
        {
            { Transition.OneShotShelvedToTimedShelved, ObjectIds.ShelvedStateMachineType_OneShotShelvedToTimedShelved },
            { Transition.OneShotShelvedToUnshelved, ObjectIds.ShelvedStateMachineType_OneShotShelvedToUnshelved },
            { Transition.TimedShelvedToOneShotShelved, ObjectIds.ShelvedStateMachineType_TimedShelvedToOneShotShelved },
            { Transition.TimedShelvedToUnshelved, ObjectIds.ShelvedStateMachineType_TimedShelvedToUnshelved },
            { Transition.UnshelvedToOneShotShelved, ObjectIds.ShelvedStateMachineType_UnshelvedToOneShotShelved },
            { Transition.UnshelvedToTimedShelved, ObjectIds.ShelvedStateMachineType_UnshelvedToTimedShelved }
        };
        #endregion

        #region IMethodDispatcher Implementation

        /// <summary>
        /// Get callback for calling a method.
        /// </summary>
        public virtual CallMethodEventHandler GetMethodDispatcher(RequestContext context, NodeId objectId, NodeId methodId)
        {
            // Every object and method id gets the same callback; the id is only examined inside
            // DispatchMethod.
            return DispatchMethod;
        }

        /// <summary>
        /// Get async callback for calling a method.
        /// </summary>
        public virtual CallAsyncMethodEventHandler GetAsyncMethodDispatcher(RequestContext context, NodeId objectId, NodeId methodId)
        {
            // As with the synchronous dispatcher, the ids are ignored here and checked in
            // DispatchMethodAsync.
            return DispatchMethodAsync;
        }

        #region Synchronous Methods

        /// <summary>
        /// Executes a Call operation on a Method.
        /// </summary>
        public virtual StatusCode DispatchMethod(
            RequestContext context,
            MethodHandle methodHandle,
            IList<Variant> inputArguments,
            List<StatusCode> inputArgumentResults,
            List<Variant> outputArguments)
        {
            // An implementation assigned to the property takes priority; otherwise this object is
            // used if it implements the interface. With neither, this call returns
            // BadUserAccessDenied, whereas the async path returns BadNotImplemented for the same
            // case.
            var methodsImpl = ShelvedStateMachineMethods ?? this as IShelvedStateMachineMethods;

            if (methodsImpl == null)
            {
                return StatusCodes.BadUserAccessDenied;
            }

            // Selection is by MethodDeclarationId; the first match returns its status, and an
            // unmatched id falls through to BadMethodInvalid.
            if (methodHandle.MethodDeclarationId == MethodIds.ShelvedStateMachineType_OneShotShelve)
            {
                var error = methodsImpl.OneShotShelve(
                    context,
                    this);

                error.IsGood();
                return error;
            }

            if (methodHandle.MethodDeclarationId == MethodIds.ShelvedStateMachineType_OneShotShelve2)
            {
                // inputArguments is indexed without a count check, so the caller must supply at
                // least one argument here, and two for TimedShelve2.
                var error = methodsImpl.OneShotShelve2(
                    context,
                    this,
                    inputArguments[0].ToLocalizedText());

                error.IsGood();
                return error;
            }

            if (methodHandle.MethodDeclarationId == MethodIds.ShelvedStateMachineType_TimedShelve)
            {
                // The single argument is converted to a double before being handed to TimedShelve.
                var error = methodsImpl.TimedShelve(
                    context,
                    this,
                    inputArguments[0].ToDouble());

                error.IsGood();
                return error;
            }

            if (methodHandle.MethodDeclarationId == MethodIds.ShelvedStateMachineType_TimedShelve2)
            {
                // Reads two arguments in order: a double first, then a localized text.
                var error = methodsImpl.TimedShelve2(
                    context,
                    this,
                    inputArguments[0].ToDouble(),
                    inputArguments[1].ToLocalizedText());

                error.IsGood();
                return error;
            }

            if (methodHandle.MethodDeclarationId == MethodIds.ShelvedStateMachineType_Unshelve)
            {
                var error = methodsImpl.Unshelve(
                    context,
                    this);

                error.IsGood();
                return error;
            }

            if (methodHandle.MethodDeclarationId == MethodIds.ShelvedStateMachineType_Unshelve2)
            {
                var error = methodsImpl.Unshelve2(
                    context,
                    this,
                    inputArguments[0].ToLocalizedText());

                error.IsGood();
                return error;
            }

            // Reached for any method id outside the six handled above; no implementation method is
            // called.
            return StatusCodes.BadMethodInvalid;
        }
        #endregion

        #region Asynchronous Methods

        /// <summary>
        /// The implementation of the synchronous methods.
        /// </summary>
        public IShelvedStateMachineMethods ShelvedStateMachineMethods { get; set; }

        /// <summary>
        /// The implementation of the asynchronous methods.
        /// </summary>
        public IShelvedStateMachineAsyncMethods ShelvedStateMachineAsyncMethods { get; set; }

        /// <summary>
        /// Asynchronously executes a Call operation on a Method.
        /// </summary>
        public virtual async Task<CallMethodResult> DispatchMethodAsync(
            RequestContext context,
            MethodHandle methodHandle,
            IList<Variant> inputArguments)
        {
            // Uses the same selection as DispatchMethod, but with the async property and
            // interface.
            var methodsImpl = ShelvedStateMachineAsyncMethods ?? this as IShelvedStateMachineAsyncMethods;
            var inputArgumentResults = new StatusCodeCollection();
            var outputArguments = new VariantCollection();

            StatusCode error;

            if (methodsImpl == null)
            {
                error = StatusCodes.BadNotImplemented;
            }
            else if (methodHandle.MethodDeclarationId == MethodIds.ShelvedStateMachineType_OneShotShelve)
            {
                // Each call gets the request's cancellation token, and ConfigureAwait(false) lets
                // the continuation run without returning to a captured synchronization context.
                error = await methodsImpl.OneShotShelveAsync(
                    context,
                    this,
                    context.CancellationToken).ConfigureAwait(false);
            }
            else if (methodHandle.MethodDeclarationId == MethodIds.ShelvedStateMachineType_OneShotShelve2)
            {
                // As in the synchronous path, the argument list is indexed directly, so it must
                // hold at least the arguments read here.
                error = await methodsImpl.OneShotShelve2Async(
                    context,
                    this,
                    inputArguments[0].ToLocalizedText(),
                    context.CancellationToken).ConfigureAwait(false);
            }
            else if (methodHandle.MethodDeclarationId == MethodIds.ShelvedStateMachineType_TimedShelve)
            {
                error = await methodsImpl.TimedShelveAsync(
                    context,
                    this,
                    inputArguments[0].ToDouble(),
                    context.CancellationToken).ConfigureAwait(false);
            }
            else if (methodHandle.MethodDeclarationId == MethodIds.ShelvedStateMachineType_TimedShelve2)
            {
                error = await methodsImpl.TimedShelve2Async(
                    context,
                    this,
                    inputArguments[0].ToDouble(),
                    inputArguments[1].ToLocalizedText(),
                    context.CancellationToken).ConfigureAwait(false);
            }
            else if (methodHandle.MethodDeclarationId == MethodIds.ShelvedStateMachineType_Unshelve)
            {
                error = await methodsImpl.UnshelveAsync(
                    context,
                    this,
                    context.CancellationToken).ConfigureAwait(false);
            }
            else if (methodHandle.MethodDeclarationId == MethodIds.ShelvedStateMachineType_Unshelve2)
            {
                error = await methodsImpl.Unshelve2Async(
                    context,
                    this,
                    inputArguments[0].ToLocalizedText(),
                    context.CancellationToken).ConfigureAwait(false);
            }
            else
            {
                // An unknown method id becomes BadMethodInvalid inside the result rather than an
                // exception.
                error = StatusCodes.BadMethodInvalid;
            }

            // Wraps the chosen status together with the two collections created at the start.
            var result = new CallMethodResult
            {
                StatusCode = error,
                InputArgumentResults = inputArgumentResults,
                OutputArguments = outputArguments
            };

            return result;
        }
        #endregion
        #endregion
    }
}
