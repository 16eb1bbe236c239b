/*
 * Models a file-transfer state machine with five states (Idle, ReadPrepare, ReadTransfer,
 * ApplyWrite, Error) and the transitions allowed between them. The current state and the last
 * transition are kept as nullable enums, and every assignment through their properties is copied
 * into the inherited CurrentState and LastTransition nodes. SwitchToState is the normal entry
 * point: it looks up the transition that links the old and new state with GetTransitions, sets the
 * state and then the transition, and raises Switched. The node text, name, number and NodeId come
 * from the static lookup tables at the end of the class. Method calls from clients reach this
 * object through IMethodDispatcher, where the sync and async dispatchers handle only Reset and
 * forward it to a configurable sink.
 */
#region Using Directives
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using NormeTra.UaBase;
#endregion

// THIS IS A GENERATED FILE. DO NOT CHANGE THE CONTENTS.
namespace NormeTra.UaServer
{
    /// <summary>
    /// A state machine that defines the behaviour of an file transfer.
    /// </summary>
    [UaTypeDefinition(NodeId = 15803, NamespaceUri = "http://opcfoundation.org/UA/")]
    public class FileTransferStateMachineModel : FiniteStateMachineModel, IMethodDispatcher
    {
        #region Constructors
        /// <summary>
        /// Constructs a new instance.
        /// </summary>
        public FileTransferStateMachineModel()
        : this(null)
        {
        }

        /// <summary>
        /// Constructs a new instance based on a template.
        /// </summary>
        public FileTransferStateMachineModel(FileTransferStateMachineModel template, NormeTra.UaBase.DummyArgument dummy = null)
        : base((FiniteStateMachineModel)template, null)
        {
        }
        #endregion

        #region Internal States
        /// <summary>
        /// The values for the InternalState state.
        /// </summary>
        public enum State : uint
        {
            /// <summary>
            /// No transfer is currently in process and no error state is set.
            /// </summary>
            Idle = 1u,

            /// <summary>
            /// An internal state for read preparations.
            /// </summary>
            ReadPrepare = 2u,

            /// <summary>
            /// An internal state for read operations.
            /// </summary>
            ReadTransfer = 3u,

            /// <summary>
            /// An internal state for applying writes.
            /// </summary>
            ApplyWrite = 4u,

            /// <summary>
            /// In Error state means there is an Error in the File Transfer process.
            /// </summary>
            Error = 5u,
        }

        /// <summary>
        /// The current Internal State for the instance.
        /// </summary>
        public State? InternalState
        {
            // Returns the cached field only and does not read the CurrentState node, so the two
            // can differ if m_state is written directly.
            get { return m_state; }

            // Protected, so only this class and subclasses change the state, normally through
            // SwitchToState.
            protected set
            {
                // The field is stored before the node check, so the value is kept even when the
                // instance has no CurrentState node.
                m_state = value;

                // CurrentState can be null, and then only the field is updated.
                if (this.CurrentState != null)
                {
                    if (m_state != null)
                    {
                        State valueOfState = m_state.Value;

                        // Every CurrentState field is derived from the enum value. For example,
                        // ReadTransfer gives the text "ReadTransfer", the number 3, the qualified
                        // name "ReadTransfer" and the ReadTransfer object NodeId.
                        CurrentState.Value = GetLocalizedText(valueOfState);
                        CurrentState.Number = (uint)valueOfState;
                        CurrentState.Name = GetName(valueOfState);
                        CurrentState.Id = GetNodeId(valueOfState);
                        // Resets the value status to Good, which undoes the BadStateNotActive
                        // status set when the state was last cleared.
                        CurrentState.SetStatusCode("Value", StatusCodes.Good);
                    }
                    else
                    {
                        // Clearing the state blanks every CurrentState field and flags the value
                        // as not active, instead of leaving the old state visible.
                        CurrentState.Value = null;
                        CurrentState.Name = null;
                        CurrentState.Number = null;
                        CurrentState.Id = null;
                        CurrentState.SetStatusCode("Value", StatusCodes.BadStateNotActive);
                    }
                }
            }
        }
        #endregion
        #region Internal Transitions
        /// <summary>
        /// The values for the InternalTransition transitions.
        /// </summary>
        public enum Transition : uint
        {
            /// <summary>
            /// Path: ApplyWriteToError
            /// </summary>
            ApplyWriteToError = 45,

            /// <summary>
            /// Path: ApplyWriteToIdle
            /// </summary>
            ApplyWriteToIdle = 41,

            /// <summary>
            /// Path: ErrorToIdle
            /// </summary>
            ErrorToIdle = 51,

            /// <summary>
            /// Path: IdleToApplyWrite
            /// </summary>
            IdleToApplyWrite = 14,

            /// <summary>
            /// Path: IdleToReadPrepare
            /// </summary>
            IdleToReadPrepare = 12,

            /// <summary>
            /// Path: ReadPrepareToError
            /// </summary>
            ReadPrepareToError = 25,

            /// <summary>
            /// Path: ReadPrepareToReadTransfer
            /// </summary>
            ReadPrepareToReadTransfer = 23,

            /// <summary>
            /// Path: ReadTransferToError
            /// </summary>
            ReadTransferToError = 35,

            /// <summary>
            /// Path: ReadTransferToIdle
            /// </summary>
            ReadTransferToIdle = 31,
        }

        /// <summary>
        /// The last transition to occur for the instance.
        /// </summary>
        public Transition? InternalTransition
        {
            // Like InternalState, this returns the cached field, not the LastTransition node.
            get { return m_transition; }

            protected set
            {
                // The field is assigned before the node check, so it is kept even when
                // LastTransition is absent.
                m_transition = value;

                // LastTransition may be null; in that case the node update is skipped.
                if (this.LastTransition != null)
                {
                    if (m_transition != null)
                    {
                        Transition valueOfTransition = m_transition.Value;

                        LastTransition.Value = GetLocalizedText(valueOfTransition);
                        // The number is the enum value itself. For example,
                        // ReadPrepareToReadTransfer gives 23, whose digits are the State numbers 2
                        // and 3 of its two ends, and every Transition value follows that pattern.
                        LastTransition.Number = (uint)valueOfTransition;
                        // Stamped in UTC at the moment of assignment, so setting the same
                        // transition again still refreshes the time.
                        LastTransition.TransitionTime = DateTime.UtcNow;
                        LastTransition.Name = GetName(valueOfTransition);
                        LastTransition.Id = GetNodeId(valueOfTransition);
                    }
                    else
                    {
                        // A null transition also clears TransitionTime, so a client sees no
                        // transition rather than an old one.
                        LastTransition.Value = null;
                        LastTransition.Name = null;
                        LastTransition.Number = null;
                        LastTransition.Id = null;
                        LastTransition.TransitionTime = null;
                    }
                }
            }
        }
        #endregion
        #region Protected Fields
        /// <summary>
        /// Writing these fields directly skips the CurrentState and LastTransition updates done by
        /// the property setters.
        /// </summary>
        protected State? m_state;
        protected Transition? m_transition;
        #endregion

        #region Public Members
        /// <summary>
        /// An event raised after the state and/or transition of the machine has changed.
        /// </summary>
        public event EventHandler<StateMachineEventArgs<State?,Transition?>> Switched;

        /// <summary>
        /// Raises a Switched event.
        /// </summary>
        public void RaiseSwitchedEvent(State? oldState, State? state, Transition? transition)
        {
            // Copies the delegate to a local first, so a handler removed between the null check
            // and the call cannot cause a null invocation.
            EventHandler<StateMachineEventArgs<State?,Transition?>> callback = this.Switched;

            if (callback != null)
            {
                var eventArgs = new StateMachineEventArgs<State?,Transition?>(oldState, state, transition);
                // Handlers run synchronously on the caller's thread, after the state and
                // transition nodes have been updated.
                callback(this, eventArgs);
            }
        }

        /// <summary>
        /// Sets the current state.
        /// </summary>
        public virtual void SwitchToState(State? state, Transition? transition = null)
        {
            // The previous state is read before anything changes so that it can be reported in the
            // Switched event.
            State? oldState = InternalState;

            // A transition is inferred only when both ends are known; when switching from or to
            // null, the caller's transition, or null, is used unchanged.
            if (oldState != null && state != null)
            {
                // GetTransitions yields at most one item for a pair. For example, Idle to
                // ReadPrepare yields IdleToReadPrepare, while Idle to Error or Idle to Idle yields
                // nothing.
                var transitions = GetTransitions(oldState.Value, state.Value);

                if (transition != null)
                {
                    var tvalue = transition.Value;
                    // A supplied transition is kept only if it is valid for this pair. Asking for
                    // ErrorToIdle while going from Idle to ReadPrepare filters the list to empty.
                    transitions = transitions.Where(t => (t == tvalue));
                }

                // The cast to nullable makes FirstOrDefault return null for an empty list instead
                // of the enum value 0, which is not a defined Transition. An invalid or missing
                // pair therefore records no transition, and the state change still happens.
                transition = transitions.Cast<Transition?>().FirstOrDefault();
            }

            // The state is set before the transition, so both nodes are updated before Switched is
            // raised.
            this.InternalState = state;
            this.InternalTransition = transition;

            RaiseSwitchedEvent(oldState, state, transition);
        }

        /// <summary>
        /// Returns the transitions between two states.
        /// </summary>
        public static IEnumerable<Transition> GetTransitions(State oldState, State newState)
        {
            // The iterator is lazy, so this switch runs only when the caller enumerates the
            // result. An old state outside the five known values matches no case and yields
            // nothing.
            switch (oldState)
            {
                case State.Idle:
                {
                    // From Idle, only ApplyWrite and ReadPrepare can be reached.
                    if (newState == State.ApplyWrite) { yield return Transition.IdleToApplyWrite; }
                    if (newState == State.ReadPrepare) { yield return Transition.IdleToReadPrepare; }
                    break;
                }
                case State.ReadPrepare:
                {
                    // ReadPrepare can fail to Error or move on to ReadTransfer. It has no direct
                    // path back to Idle.
                    if (newState == State.Error) { yield return Transition.ReadPrepareToError; }
                    if (newState == State.ReadTransfer) { yield return Transition.ReadPrepareToReadTransfer; }
                    break;
                }
                case State.ReadTransfer:
                {
                    // ReadTransfer ends in either Error or Idle.
                    if (newState == State.Error) { yield return Transition.ReadTransferToError; }
                    if (newState == State.Idle) { yield return Transition.ReadTransferToIdle; }
                    break;
                }
                case State.ApplyWrite:
                {
                    // ApplyWrite ends in either Error or Idle.
                    if (newState == State.Error) { yield return Transition.ApplyWriteToError; }
                    if (newState == State.Idle) { yield return Transition.ApplyWriteToIdle; }
                    break;
                }
                case State.Error:
                {
                    // From Error, the only way out is back to Idle.
                    if (newState == State.Idle) { yield return Transition.ErrorToIdle; }
                    break;
                }
            }
        }

        /// <summary>
        /// Returns the LocalizedText for a state.
        /// </summary>
        public static LocalizedText GetLocalizedText(State state)
        {
            // The text is the enum member name, so an undefined cast value such as (State)9 gives
            // "9".
            string text = state.ToString();
            return new LocalizedText(text, "", text);
        }

        /// <summary>
        /// Returns a QualifiedName for a state.
        /// </summary>
        public static QualifiedName GetName(State state)
        {
            QualifiedName name;

            // Returns null rather than throwing for any value missing from the table. All five
            // defined states are present, so this happens only for undefined enum values.
            if (s_stateNames.TryGetValue(state, out name))
            {
                return name;
            }

            return null;
        }

        /// <summary>
        /// Returns a NodeId for a state.
        /// </summary>
        public static NodeId GetNodeId(State state)
        {
            NodeId nodeid;

            // NodeIds come from the ObjectIds constants of the Idle, ReadPrepare, ReadTransfer,
            // ApplyWrite and Error objects, and undefined values give null.
            if (s_stateNodeIds.TryGetValue(state, out nodeid))
            {
                return nodeid;
            }

            return null;
        }

        /// <summary>
        /// Returns a LocalizedText for a transition.
        /// </summary>
        public static LocalizedText GetLocalizedText(Transition transition)
        {
            // This uses the same rule as the state overload, so ReadTransferToIdle gives
            // "ReadTransferToIdle".
            string text = transition.ToString();
            return new LocalizedText(text, "", text);
        }

        /// <summary>
        /// Returns a QualifiedName for a transition.
        /// </summary>
        public static QualifiedName GetName(Transition transition)
        {
            QualifiedName name;

            // All nine transitions are in the table, so null is returned only for values outside
            // the enum.
            if (s_transitionNames.TryGetValue(transition, out name))
            {
                return name;
            }

            return null;
        }

        /// <summary>
        /// Returns a NodeId for a transition.
        /// </summary>
        public static NodeId GetNodeId(Transition transition)
        {
            NodeId nodeid;

            // This follows the same lookup-or-null rule as the state NodeIds, using the
            // per-transition ObjectIds constants.
            if (s_transitionNodeIds.TryGetValue(transition, out nodeid))
            {
                return nodeid;
            }

            return null;
        }
        #endregion

        #region Method Dispatcher

        /// <summary>
        /// Returns the delegate used to dispatch method calls.
        /// </summary>
        public virtual CallMethodEventHandler GetMethodDispatcher(
            RequestContext context,
            NodeId objectId,
            NodeId methodId)
        {
            // The same delegate is returned for any object and method id; the choice of method is
            // made later in DispatchMethod from the method handle.
            return DispatchMethod;
        }

        /// <summary>
        /// Returns the delegate used to dispatch async method calls.
        /// </summary>
        public virtual CallAsyncMethodEventHandler GetAsyncMethodDispatcher(
            RequestContext context,
            NodeId objectId,
            NodeId methodId)
        {
            // As with the sync path, routing by method id happens inside DispatchMethodAsync.
            return DispatchMethodAsync;
        }

        /// <summary>
        /// Called when a method call is received.
        /// </summary>
        public virtual StatusCode DispatchMethod(
            RequestContext context,
            MethodHandle methodHandle,
            IList<Variant> inputArguments,
            List<StatusCode> inputArgumentResults,
            List<Variant> outputArguments)
        {
            // The sink set in the property takes precedence; otherwise a subclass that implements
            // the interface itself handles the call.
            IFileTransferStateMachineMethods sink = FileTransferStateMachineMethods;

            if (sink == null)
            {
                sink = this as IFileTransferStateMachineMethods;
            }

            if (sink == null)
            {
                // With no sink, every call is rejected with BadUserAccessDenied before the method
                // id is checked.
                return StatusCodes.BadUserAccessDenied;
            }

            // Reset is the only method dispatched here. It needs no input arguments and writes no
            // output arguments, so those lists are left untouched.
            if (methodHandle.MethodDeclarationId == MethodIds.FileTransferStateMachineType_Reset)
            {
                var result = sink.Reset(
                    context, 
                    this);

                result.IsGood();
                return result;
            }

            // Any other method id, including valid ids of other types, is answered with
            // BadMethodInvalid.
            return StatusCodes.BadMethodInvalid;
        }

        /// <summary>
        /// Gets or sets the destination for <see cref="IFileTransferStateMachineMethods"/> service calls.
        /// </summary>
        public IFileTransferStateMachineMethods FileTransferStateMachineMethods { get; set; }

        /// <summary>
        /// Gets or sets the destination for <see cref="IFileTransferStateMachineAsyncMethods"/> service calls.
        /// </summary>
        public IFileTransferStateMachineAsyncMethods FileTransferStateMachineAsyncMethods { get; set; }

        /// <summary>
        /// Called when a async method call is received.
        /// </summary>
        public virtual async Task<CallMethodResult> DispatchMethodAsync(
            RequestContext context,
            MethodHandle methodHandle,
            System.Collections.Generic.IList<Variant> inputArguments)
        {
            // The precedence matches the sync path: the property first, then the instance itself.
            // A missing sink here gives BadNotImplemented, not the access-denied code used by the
            // sync path.
            IFileTransferStateMachineAsyncMethods sink = this.FileTransferStateMachineAsyncMethods ?? this as IFileTransferStateMachineAsyncMethods;

            // These collections stay empty because Reset takes no inputs and returns no outputs,
            // but they are still returned so the result always has non-null lists.
            var inputArgumentResults = new NormeTra.UaBase.StatusCodeCollection();
            var outputArguments = new NormeTra.UaBase.VariantCollection();

            StatusCode result;

            if (sink == null)
            {
                result = StatusCodes.BadNotImplemented;
            }

            else if (methodHandle.MethodDeclarationId == MethodIds.FileTransferStateMachineType_Reset)
            {
                // The request's cancellation token is passed on, and ConfigureAwait(false) lets
                // the continuation run without the captured synchronization context.
                result = await sink.ResetAsync(
                    context, 
                    this, 
                    context.CancellationToken).ConfigureAwait(false);
            }

            else
            {
                // Unknown method ids fall through to BadMethodInvalid. The result is still wrapped
                // in a CallMethodResult with the empty argument lists.
                result = StatusCodes.BadMethodInvalid;
            }

            // return result.
            return new NormeTra.UaBase.CallMethodResult()
            {
                StatusCode = result,
                InputArgumentResults = inputArgumentResults,
                OutputArguments = outputArguments
            };
        }
        #endregion
        
        #region Static Members
        /// <summary>
        /// These are the qualified names used by GetName; each matches its enum member name, cast
        /// from a string.
        /// </summary>
        private static readonly IDictionary<State, QualifiedName> s_stateNames = new Dictionary<State, QualifiedName>()
        {
            { State.Idle, (QualifiedName)"Idle" },
            { State.ReadPrepare, (QualifiedName)"ReadPrepare" },
            { State.ReadTransfer, (QualifiedName)"ReadTransfer" },
            { State.ApplyWrite, (QualifiedName)"ApplyWrite" },
            { State.Error, (QualifiedName)"Error" },
        };

        /// <summary>
        /// These are the NodeIds that GetNodeId copies into CurrentState.Id, one per state.
        /// </summary>
        private static readonly IDictionary<State, NodeId> s_stateNodeIds = new Dictionary<State, NodeId>()
        {
            { State.Idle, ObjectIds.FileTransferStateMachineType_Idle },
            { State.ReadPrepare, ObjectIds.FileTransferStateMachineType_ReadPrepare },
            { State.ReadTransfer, ObjectIds.FileTransferStateMachineType_ReadTransfer },
            { State.ApplyWrite, ObjectIds.FileTransferStateMachineType_ApplyWrite },
            { State.Error, ObjectIds.FileTransferStateMachineType_Error },
        };

        /// <summary>
        /// There is one entry per Transition member, nine in all, and they are read by GetName for
        /// LastTransition.Name.
        /// </summary>
        private static readonly IDictionary<Transition, QualifiedName> s_transitionNames = new Dictionary<Transition, QualifiedName>()
        {
            { Transition.ApplyWriteToError, (QualifiedName)"ApplyWriteToError" },
            { Transition.ApplyWriteToIdle, (QualifiedName)"ApplyWriteToIdle" },
            { Transition.ErrorToIdle, (QualifiedName)"ErrorToIdle" },
            { Transition.IdleToApplyWrite, (QualifiedName)"IdleToApplyWrite" },
            { Transition.IdleToReadPrepare, (QualifiedName)"IdleToReadPrepare" },
            { Transition.ReadPrepareToError, (QualifiedName)"ReadPrepareToError" },
            { Transition.ReadPrepareToReadTransfer, (QualifiedName)"ReadPrepareToReadTransfer" },
            { Transition.ReadTransferToError, (QualifiedName)"ReadTransferToError" },
            { Transition.ReadTransferToIdle, (QualifiedName)"ReadTransferToIdle" },
        };

        /// <summary>
        /// These are the NodeIds that GetNodeId copies into LastTransition.Id; a transition missing
        /// from this table would show a null Id.
        /// </summary>
        private static readonly IDictionary<Transition, NodeId> s_transitionNodeIds = new Dictionary<Transition, NodeId>()
        {
            { Transition.ApplyWriteToError, ObjectIds.FileTransferStateMachineType_ApplyWriteToError },
            { Transition.ApplyWriteToIdle, ObjectIds.FileTransferStateMachineType_ApplyWriteToIdle },
            { Transition.ErrorToIdle, ObjectIds.FileTransferStateMachineType_ErrorToIdle },
            { Transition.IdleToApplyWrite, ObjectIds.FileTransferStateMachineType_IdleToApplyWrite },
            { Transition.IdleToReadPrepare, ObjectIds.FileTransferStateMachineType_IdleToReadPrepare },
            { Transition.ReadPrepareToError, ObjectIds.FileTransferStateMachineType_ReadPrepareToError },
            { Transition.ReadPrepareToReadTransfer, ObjectIds.FileTransferStateMachineType_ReadPrepareToReadTransfer },
            { Transition.ReadTransferToError, ObjectIds.FileTransferStateMachineType_ReadTransferToError },
            { Transition.ReadTransferToIdle, ObjectIds.FileTransferStateMachineType_ReadTransferToIdle },
        };
        #endregion
    }
}
