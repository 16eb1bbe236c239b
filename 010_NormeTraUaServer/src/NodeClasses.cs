#region Using Directives

using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using System.Threading;
using System.Xml.Serialization;
using System.Threading.Tasks;

using NormeTra.UaBase;

#endregion

namespace NormeTra.UaServer
{
	#region ProgramStateMachineModel Class
	#if (!OPCUA_EXCLUDE_ProgramStateMachineModel)

	/// <summary>
	/// A concrete node type used to work with the corresponding object.
	/// </summary>
	[UaTypeDefinition(NodeId = 2391u, NamespaceUri = NamespaceUris.OpcUa)]
	public class ProgramStateMachineModel : FiniteStateMachineModel
	{
		#region Constructors

		/// <summary>
		/// Initializes the object with its default attribute values.
		/// </summary>
		public ProgramStateMachineModel()
		: this(null, null)
		{
		}

		/// <summary>
		/// Initializes the object with specified template.
		/// </summary>
		/// <param name="template">The template to copy from.</param>
		/// <param name="dummy">Dummy argument.</param>
		public ProgramStateMachineModel(ProgramStateMachineModel template, DummyArgument dummy = null)
		: base(template, null)
		{
			if (template == null)
			{
				CurrentState = new FiniteStateVariableModel();
				LastTransition = new FiniteTransitionVariableModel();
			}
			else
			{
				AutoDelete = template.AutoDelete;
				CurrentState = new FiniteStateVariableModel(template.CurrentState);
				Deletable = template.Deletable;
				
				if (template.FinalResultData != null)
				{
					FinalResultData = new BaseObjectModel(template.FinalResultData);
				}

				LastTransition = new FiniteTransitionVariableModel(template.LastTransition);
				
				if (template.ProgramDiagnostic != null)
				{
					ProgramDiagnostic = new ProgramDiagnostic2Model(template.ProgramDiagnostic);
				}

				RecycleCount = template.RecycleCount;
			}
		}
		#endregion

		#region Enumerations

		/// <summary>
		/// The possible values for State.
		/// </summary>
		public enum State : uint
		{
			/// <summary>Ready</summary>
			Ready = 12,

			/// <summary>Running</summary>
			Running = 13,

			/// <summary>Suspended</summary>
			Suspended = 14,

			/// <summary>Halted</summary>
			Halted = 11
		}
		
		/// <summary>
		/// The possible values for Transition.
		/// </summary>
		public enum Transition : uint
		{
			/// <summary>HaltedToReady</summary>
			HaltedToReady = 1,
			
			/// <summary>ReadyToHalted</summary>
			ReadyToHalted = 9,
			
			/// <summary>ReadyToRunning</summary>
			ReadyToRunning = 2,
			
			/// <summary>RunningToHalted</summary>
			RunningToHalted = 3,
			
			/// <summary>RunningToReady</summary>
			RunningToReady = 4,
			
			/// <summary>RunningToSuspended</summary>
			RunningToSuspended = 5,
			
			/// <summary>SuspendedToHalted</summary>
			SuspendedToHalted = 7,
			
			/// <summary>SuspendedToReady</summary>
			SuspendedToReady = 8,
			
			/// <summary>SuspendedToRunning</summary>
			SuspendedToRunning = 6
		}
		#endregion

		#region Public Members

		/// <summary>GetName</summary>
		private static readonly IDictionary<State, QualifiedName> s_stateNames = new Dictionary<State, QualifiedName>()
		{
			{ State.Ready, "Ready" },
			{ State.Running, "Running" },
			{ State.Suspended, "Suspended" },
			{ State.Halted, "Halted" }
		};

		/// <summary>GetNodeId</summary>
		private static readonly IDictionary<State, NodeId> s_stateNodeIds = new Dictionary<State, NodeId>()
		{
			{ State.Ready, ObjectIds.ProgramStateMachineType_Ready },
			{ State.Running, ObjectIds.ProgramStateMachineType_Running },
			{ State.Suspended, ObjectIds.ProgramStateMachineType_Suspended },
			{ State.Halted, ObjectIds.ProgramStateMachineType_Halted }
		};

		/// <summary>GetName</summary>
		private static readonly IDictionary<Transition, QualifiedName> s_transitionNames = new Dictionary<Transition, QualifiedName>()
		{
			{ Transition.HaltedToReady, "HaltedToReady" },
			{ Transition.ReadyToHalted, "ReadyToHalted" },
			{ Transition.ReadyToRunning, "ReadyToRunning" },
			{ Transition.RunningToHalted, "RunningToHalted" },
			{ Transition.RunningToReady, "RunningToReady" },
			{ Transition.RunningToSuspended, "RunningToSuspended" },
			{ Transition.SuspendedToHalted, "SuspendedToHalted" },
			{ Transition.SuspendedToReady, "SuspendedToReady" },
			{ Transition.SuspendedToRunning, "SuspendedToRunning" }
		};

		/// <summary>GetNodeId</summary>
		private static readonly IDictionary<Transition, NodeId> s_transitionNodeIds = new Dictionary<Transition, NodeId>()
		{
			{ Transition.HaltedToReady, ObjectIds.ProgramStateMachineType_HaltedToReady },
			{ Transition.ReadyToHalted, ObjectIds.ProgramStateMachineType_ReadyToHalted },
			{ Transition.ReadyToRunning, ObjectIds.ProgramStateMachineType_ReadyToRunning },
			{ Transition.RunningToHalted, ObjectIds.ProgramStateMachineType_RunningToHalted },
			{ Transition.RunningToReady, ObjectIds.ProgramStateMachineType_RunningToReady },
			{ Transition.RunningToSuspended, ObjectIds.ProgramStateMachineType_RunningToSuspended },
			{ Transition.SuspendedToHalted, ObjectIds.ProgramStateMachineType_SuspendedToHalted },
			{ Transition.SuspendedToReady, ObjectIds.ProgramStateMachineType_SuspendedToReady },
			{ Transition.SuspendedToRunning, ObjectIds.ProgramStateMachineType_SuspendedToRunning }
		};

		/// <summary>
		/// The local value of the AutoDelete component.
		/// </summary>
		[UaInstanceDeclaration(NamespaceUri = NamespaceUris.OpcUa)]
		public bool AutoDelete
		{
			get { return m_AutoDelete; }

			set
			{
				SetField(ref m_AutoDelete, value, "AutoDelete");
			}
		}
		
		/// <summary>
		/// The local value of the CurrentState component.
		/// </summary>
		[UaInstanceDeclaration(NamespaceUri = NamespaceUris.OpcUa)]
		public new FiniteStateVariableModel CurrentState
		{
			get { return base.CurrentState; }
			set { base.CurrentState = value; }
		}
		
		/// <summary>
		/// The local value of the Deletable component.
		/// </summary>
		[UaInstanceDeclaration(NamespaceUri = NamespaceUris.OpcUa)]
		public bool Deletable
		{
			get { return m_Deletable; }

			set
			{
				SetField(ref m_Deletable, value, "Deletable");
			}
		}
		
		/// <summary>
		/// The local value of the FinalResultData component.
		/// </summary>
		[UaInstanceDeclaration(NamespaceUri = NamespaceUris.OpcUa)]
		public BaseObjectModel FinalResultData
		{
			get;
			set;
		}
		
		/// <summary>
		/// The local value of the LastTransition component.
		/// </summary>
		[UaInstanceDeclaration(NamespaceUri = NamespaceUris.OpcUa)]
		public new FiniteTransitionVariableModel LastTransition
		{
			get { return base.LastTransition; }
			set { base.LastTransition = value; }
		}
		
		/// <summary>
		/// The local value of the ProgramDiagnostic component.
		/// </summary>
		[UaInstanceDeclaration(NamespaceUri = NamespaceUris.OpcUa)]
		public ProgramDiagnostic2Model ProgramDiagnostic
		{
			get;
			set;
		}
		
		/// <summary>
		/// The local value of the RecycleCount component.
		/// </summary>
		[UaInstanceDeclaration(NamespaceUri = NamespaceUris.OpcUa)]
		public int RecycleCount
		{
			get { return m_RecycleCount; }

			set
			{
				SetField(ref m_RecycleCount, value, "RecycleCount");
			}
		}
		/// <summary>
		/// Gets or sets the internal state of the state machine, and updates the state model too (if the state model is not null).
		/// </summary>
		/// <value>
		/// The internal state.
		/// </value>
		public ProgramStateMachineModel.State? InternalState
		{
		    get
		    {
		        return m_state;
		    }
		    protected set
		    {
		        m_state = value;
		        if (this.CurrentState != null)
		        {
		            if (m_state.HasValue)
		            {
		                var state = m_state.Value;
		                this.CurrentState.Value = GetLocalizedText(state);
		                this.CurrentState.Number = (uint) state;
		                this.CurrentState.Name = GetName(state);
		                this.CurrentState.Id = GetNodeId(state);
		                this.CurrentState.SetStatusCode("Value", StatusCodes.Good);
		            }
		            else
		            {
		                this.CurrentState.Value = null;
		                this.CurrentState.Name = null;
		                this.CurrentState.Number = null;
		                this.CurrentState.Id = null;
		                this.CurrentState.SetStatusCode("Value", StatusCodes.BadStateNotActive);
		            }
		        }
		    }
		}

		/// <summary>
		/// The values of the internal transitions of the state machine instance.
		/// </summary>
		public ProgramStateMachineModel.Transition? InternalTransition
		{
		    get
		    {
		        return m_transition;
		    }
		    protected set
		    {
		        m_transition = value;
		        if (this.LastTransition != null)
		        {
		            if (m_transition.HasValue)
		            {
		                var transition = m_transition.Value;
		                this.LastTransition.Value = GetLocalizedText(transition);
		                this.LastTransition.Number = (uint) transition;
		                this.LastTransition.TransitionTime = DateTime.UtcNow;
		                this.LastTransition.Name = GetName(transition);
		                this.LastTransition.Id = GetNodeId(transition);
		            }
		            else
		            {
		                this.LastTransition.Value = null;
		                this.LastTransition.Name = null;
		                this.LastTransition.Number = null;
		                this.LastTransition.Id = null;
		                this.LastTransition.TransitionTime = null;
		            }
		        }
		    }
		}

		/// <summary>
		/// Raised when the state machine has switched its state.
		/// </summary>
		public event EventHandler<StateMachineEventArgs<ProgramStateMachineModel.State?, ProgramStateMachineModel.Transition?>> Switched;

		/// <summary>
		/// Raises the <see cref="Switched" /> event.
		/// </summary>
		/// <param name="oldState">The old state. If no state is active, null.</param>
		/// <param name="state">The new state. If the state was reset, null.</param>
		/// <param name="transition">The last transition. If the state was reset, null.</param>
		public void RaiseSwitchedEvent(ProgramStateMachineModel.State? oldState, ProgramStateMachineModel.State? state, ProgramStateMachineModel.Transition? transition)
		{
		    if (this.Switched != null)
		    {
		        var eventArgs = new StateMachineEventArgs<ProgramStateMachineModel.State?, ProgramStateMachineModel.Transition?>(oldState, state, transition);
		        this.Switched?.Invoke(this, eventArgs);
		    }
		}

		/// <summary>
		/// Changes the current state (and the last transition, if specified).
		/// </summary>
		/// <param name="state">The state you want to switch to.</param>
		/// <param name="transition">The transition you previously selected, or null if you just want to reset the state.</param>
		public virtual void SwitchToState(ProgramStateMachineModel.State? state, ProgramStateMachineModel.Transition? transition = null)
		{
			var oldState = this.InternalState;

			if (oldState.HasValue && state.HasValue)
			{
				var transitions = GetTransitions(oldState.Value, state.Value);

				if (transition != null)
				{
					var tvalue = transition.Value;
					transitions = transitions.Where(t => t == tvalue);
				}

				transition = transitions.Cast<ProgramStateMachineModel.Transition?>().FirstOrDefault();
			}

			this.InternalState = state;
			this.InternalTransition = transition;

			this.RaiseSwitchedEvent(oldState, state, transition);
		}		
		#endregion
		#region GetTransitions/GetLocalizedText/GetName/GetNodeId Methods

		/// <summary>
		/// Gets the transitions that lead from oldState to newState.
		/// </summary>
		/// <param name="oldState">The old state.</param>
		/// <param name="newState">The new state.</param>
		/// <returns>
		/// The matching transitions; empty if there is none.
		/// </returns>
		public static IEnumerable<ProgramStateMachineModel.Transition> GetTransitions(ProgramStateMachineModel.State oldState, ProgramStateMachineModel.State newState)
		{
		    switch (oldState)
		    {
		        case State.Ready:
	                if (newState == ProgramStateMachineModel.State.Halted)
	                    yield return ProgramStateMachineModel.Transition.ReadyToHalted;
	                if (newState == ProgramStateMachineModel.State.Running)
	                    yield return ProgramStateMachineModel.Transition.ReadyToRunning;
	                break;
	            case State.Running:
	                if (newState == ProgramStateMachineModel.State.Halted)
	                    yield return ProgramStateMachineModel.Transition.RunningToHalted;
	                if (newState == ProgramStateMachineModel.State.Ready)
	                    yield return ProgramStateMachineModel.Transition.RunningToReady;
	                if (newState == ProgramStateMachineModel.State.Suspended)
	                    yield return ProgramStateMachineModel.Transition.RunningToSuspended;
	                break;
	            case State.Suspended:
	                if (newState == ProgramStateMachineModel.State.Halted)
	                    yield return ProgramStateMachineModel.Transition.SuspendedToHalted;
	                if (newState == ProgramStateMachineModel.State.Ready)
	                    yield return ProgramStateMachineModel.Transition.SuspendedToReady;
	                if (newState == ProgramStateMachineModel.State.Running)
	                    yield return ProgramStateMachineModel.Transition.SuspendedToRunning;
	            break;
	            case State.Halted:
	                if (newState == ProgramStateMachineModel.State.Ready)
	                    yield return ProgramStateMachineModel.Transition.HaltedToReady;
	                break;
            }
		}

		/// <summary>
		/// Gets the localized text from the state. In fact, it gets the name of the enumeration value.
		/// </summary>
		/// <param name="state">The state.</param>
		/// <returns>
		/// The localized text.
		/// </returns>
		public static LocalizedText GetLocalizedText(ProgramStateMachineModel.State state)
		{
			var text = state.ToString();
		    return new LocalizedText(text, "", text);
		}

		/// <summary>
		/// Gets the name of the state.
		/// </summary>
		/// <param name="state">The state.</param>
		/// <returns>The name of the state, or null if not found.</returns>
		public static QualifiedName GetName(ProgramStateMachineModel.State state)
		{
		    if (s_stateNames.TryGetValue(state, out var name))
		    {
		        return name;
		    }
		    return null;
		}

		/// <summary>
		/// Gets the node id of the state.
		/// </summary>
		/// <param name="state">The state.</param>
		/// <returns>The node id of the state, or null if not found.</returns>
		public static NodeId GetNodeId(ProgramStateMachineModel.State state)
		{
		    if (s_stateNodeIds.TryGetValue(state, out var nodeId))
		    {
		        return nodeId;
		    }
		    return null;
		}

		/// <summary>
		/// Gets the localized text from the transition. In fact, it gets the name of the enumeration value.
		/// </summary>
		/// <param name="transition">The transition.</param>
		/// <returns>
		/// The localized text.
		/// </returns>
		public static LocalizedText GetLocalizedText(ProgramStateMachineModel.Transition transition)
		{
			var text = transition.ToString();
		    return new LocalizedText(text, "", text);
		}

		/// <summary>
		/// Gets the name of the transition.
		/// </summary>
		/// <param name="transition">The transition.</param>
		/// <returns>The name of the transition, or null if not found.</returns>
		public static QualifiedName GetName(ProgramStateMachineModel.Transition transition)
		{
		    if (s_transitionNames.TryGetValue(transition, out var name))
		    {
		        return name;
		    }
		    return null;
		}

		/// <summary>
		/// Gets the node id of the transition.
		/// </summary>
		/// <param name="transition">The transition.</param>
		/// <returns>The node id of the transition, or null if not found.</returns>
		public static NodeId GetNodeId(ProgramStateMachineModel.Transition transition)
		{
		    if (s_transitionNodeIds.TryGetValue(transition, out var nodeId))
		    {
		        return nodeId;
		    }
		    return null;
		}
		#endregion

		#region Private Fields

		/// <summary>Value of the AutoDelete component.</summary>
		private bool m_AutoDelete;
		
		/// <summary>Value of the Deletable component.</summary>
		private bool m_Deletable;
		
		/// <summary>Value of the RecycleCount component.</summary>
		private int m_RecycleCount;

		/// <summary>
		/// Stores the current state.
		/// </summary>
		protected ProgramStateMachineModel.State? m_state;

		/// <summary>
		/// Stores the current transition.
		/// </summary>
		protected ProgramStateMachineModel.Transition? m_transition;
		#endregion
	}
	#endif
	#endregion

	#region StateModel Class
	#if (!OPCUA_EXCLUDE_StateModel)

	/// <summary>
	/// A concrete node type used to work with the corresponding object.
	/// </summary>
	[UaTypeDefinition(NodeId = 2307u, NamespaceUri = NamespaceUris.OpcUa)]
	public class StateModel : BaseObjectModel
	{
		#region Constructors

		/// <summary>
		/// Initializes the object with its default attribute values.
		/// </summary>
		public StateModel()
		: this(null, null)
		{
		}

		/// <summary>
		/// Initializes the object with specified template.
		/// </summary>
		/// <param name="template">The template to copy from.</param>
		/// <param name="dummy">Dummy argument.</param>
		public StateModel(StateModel template, DummyArgument dummy = null)
		: base(template, null)
		{
			if (template != null)
			{
				StateNumber = template.StateNumber;
			}
		}
		#endregion

		#region Public Members

		/// <summary>
		/// The local value of the StateNumber component.
		/// </summary>
		[UaInstanceDeclaration(NamespaceUri = NamespaceUris.OpcUa)]
		public uint StateNumber
		{
			get { return m_StateNumber; }

			set
			{
				SetField(ref m_StateNumber, value, "StateNumber");
			}
		}
		#endregion

		#region Private Fields

		/// <summary>Value of the StateNumber component.</summary>
		private uint m_StateNumber;
		#endregion
	}
	#endif
	#endregion

	#region ChoiceStateModel Class
	#if (!OPCUA_EXCLUDE_ChoiceStateModel)

	/// <summary>
	/// A concrete node type used to work with the corresponding object.
	/// </summary>
	[UaTypeDefinition(NodeId = 15109u, NamespaceUri = NamespaceUris.OpcUa)]
	public class ChoiceStateModel : StateModel
	{
		#region Constructors

		/// <summary>
		/// Initializes the object with its default attribute values.
		/// </summary>
		public ChoiceStateModel()
		: this(null, null)
		{
		}

		/// <summary>
		/// Initializes the object with specified template.
		/// </summary>
		/// <param name="template">The template to copy from.</param>
		/// <param name="dummy">Dummy argument.</param>
		public ChoiceStateModel(ChoiceStateModel template, DummyArgument dummy = null)
		: base(template, null)
		{
		}
		#endregion
	}
	#endif
	#endregion

	#region InitialStateModel Class
	#if (!OPCUA_EXCLUDE_InitialStateModel)

	/// <summary>
	/// A concrete node type used to work with the corresponding object.
	/// </summary>
	[UaTypeDefinition(NodeId = 2309u, NamespaceUri = NamespaceUris.OpcUa)]
	public class InitialStateModel : StateModel
	{
		#region Constructors

		/// <summary>
		/// Initializes the object with its default attribute values.
		/// </summary>
		public InitialStateModel()
		: this(null, null)
		{
		}

		/// <summary>
		/// Initializes the object with specified template.
		/// </summary>
		/// <param name="template">The template to copy from.</param>
		/// <param name="dummy">Dummy argument.</param>
		public InitialStateModel(InitialStateModel template, DummyArgument dummy = null)
		: base(template, null)
		{
		}
		#endregion
	}
	#endif
	#endregion

	#region TemporaryFileTransferModel Class
	#if (!OPCUA_EXCLUDE_TemporaryFileTransferModel)

	/// <summary>
	/// A concrete node type used to work with the corresponding object.
	/// </summary>
	[UaTypeDefinition(NodeId = 15744u, NamespaceUri = NamespaceUris.OpcUa)]
	public class TemporaryFileTransferModel : BaseObjectModel, IMethodDispatcher
	{
		#region Constructors

		/// <summary>
		/// Initializes the object with its default attribute values.
		/// </summary>
		public TemporaryFileTransferModel()
		: this(null, null)
		{
		}

		/// <summary>
		/// Initializes the object with specified template.
		/// </summary>
		/// <param name="template">The template to copy from.</param>
		/// <param name="dummy">Dummy argument.</param>
		public TemporaryFileTransferModel(TemporaryFileTransferModel template, DummyArgument dummy = null)
		: base(template, null)
		{
			if (template != null)
			{
				ClientProcessingTimeout = template.ClientProcessingTimeout;
			}
		}
		#endregion

		#region Public Members

		/// <summary>
		/// The local value of the ClientProcessingTimeout component.
		/// </summary>
		[UaInstanceDeclaration(NamespaceUri = NamespaceUris.OpcUa)]
		public double ClientProcessingTimeout
		{
			get { return m_ClientProcessingTimeout; }

			set
			{
				SetField(ref m_ClientProcessingTimeout, value, "ClientProcessingTimeout");
			}
		}

		/// <summary>
		/// The method handler that dispatches all methods exposed by this instance.
		/// </summary>
		/// <param name="context">The context.</param>
		/// <param name="objectId">The id of the owning object.</param>
		/// <param name="methodId">The id of the method to call.</param>
		/// <returns>
		/// The method handler for the method on this instance.
		/// </returns>
		public virtual CallMethodEventHandler GetMethodDispatcher(
			RequestContext context,
			NodeId objectId,
			NodeId methodId)
		{
			return DispatchMethod;
		}

		/// <summary>
		/// The async method handler that dispatches all methods exposed by this instance for async implementation.
		/// </summary>
		/// <param name="context">The context.</param>
		/// <param name="objectId">The id of the owning object.</param>
		/// <param name="methodId">The id of the method to call.</param>
		/// <returns>
		/// The method handler for the method on this instance.
		/// </returns>
		public virtual CallAsyncMethodEventHandler GetAsyncMethodDispatcher(
			RequestContext context,
			NodeId objectId,
			NodeId methodId)
		{
			return DispatchMethodAsync;
		}

		/// <summary>
		/// The method handler that dispatches all methods exposed by this instance.
		/// </summary>
		/// <param name="context">The context for the method.</param>
		/// <param name="methodHandle">The handle previously assigned to method being called.</param>
		/// <param name="inputArguments">The input arguments.</param>
		/// <param name="inputArgumentResults">The input argument results.</param>
		/// <param name="outputArguments">The output arguments.</param>
		/// <returns>A result code for the service call.</returns>
		public virtual StatusCode DispatchMethod(
			RequestContext context,
			MethodHandle methodHandle,
			IList<Variant> inputArguments,
			List<StatusCode> inputArgumentResults,
			List<Variant> outputArguments)
		{
			var methods = TemporaryFileTransferMethods ?? this as ITemporaryFileTransferMethods;

			if (methods == null)
			{
				return StatusCodes.BadUserAccessDenied;
			}

			if (methodHandle.MethodDeclarationId == MethodIds.TemporaryFileTransferType_CloseAndCommit)
			{
				var result = methods.CloseAndCommit(
					context,
					this,
					inputArguments[0].ToUInt32(),
					out var out_CompletionStateMachine);

				if (result.IsGood())
				{
					outputArguments[0] = new Variant(out_CompletionStateMachine);
				}
				return result;
			}

			if (methodHandle.MethodDeclarationId == MethodIds.TemporaryFileTransferType_GenerateFileForRead)
			{
				var result = methods.GenerateFileForRead(
					context,
					this,
					inputArguments[0],
					out var out_FileNodeId,
					out var out_FileHandle,
					out var out_CompletionStateMachine);

				if (result.IsGood())
				{
					outputArguments[0] = new Variant(out_FileNodeId);
					outputArguments[1] = new Variant(out_FileHandle);
					outputArguments[2] = new Variant(out_CompletionStateMachine);
				}
				return result;
			}

			if (methodHandle.MethodDeclarationId == MethodIds.TemporaryFileTransferType_GenerateFileForWrite)
			{
				var result = methods.GenerateFileForWrite(
					context,
					this,
					inputArguments[0],
					out var out_FileNodeId,
					out var out_FileHandle);

				if (result.IsGood())
				{
					outputArguments[0] = new Variant(out_FileNodeId);
					outputArguments[1] = new Variant(out_FileHandle);
				}
				return result;
			}

			return StatusCodes.BadMethodInvalid;
		}

		/// <summary>
		/// Gets or sets the methods object.
		/// </summary>
		/// <value>
		/// The methods object.
		/// </value>
		public ITemporaryFileTransferMethods TemporaryFileTransferMethods
		{
			get;
			set;
		}

		/// <summary>
		/// Gets or sets the async methods object.
		/// </summary>
		/// <value>
		/// The async methods object.
		/// </value>
		public ITemporaryFileTransferAsyncMethods TemporaryFileTransferAsyncMethods
		{
			get;
			set;
		}

		/// <summary>
		/// The async method handler that dispatches all methods exposed by this instance.
		/// </summary>
		/// <param name="context">The context for the method.</param>
		/// <param name="methodHandle">The handle previously assigned to method being called.</param>
		/// <param name="inputArguments">The input arguments.</param>
		/// <returns>A result code for the service call.</returns>
		public virtual async Task<CallMethodResult> DispatchMethodAsync(
			RequestContext context,
			MethodHandle methodHandle,
			IList<Variant> inputArguments)
		{
			var methods = TemporaryFileTransferAsyncMethods ?? this as ITemporaryFileTransferAsyncMethods;
			var inputArgumentResults = new StatusCodeCollection();
			var outputArguments = new VariantCollection();

			StatusCode result;
			if (methods == null)
			{
				result = StatusCodes.BadNotImplemented;
			}
			else if (methodHandle.MethodDeclarationId == MethodIds.TemporaryFileTransferType_CloseAndCommit)
			{
				var methodResult = await methods.CloseAndCommitAsync(
					context,
					this,
					inputArguments[0].ToUInt32(),
					context.CancellationToken).ConfigureAwait(false);

				result = methodResult.StatusCode;

				if (result.IsGood())
				{
					outputArguments.Add(new Variant(methodResult.CompletionStateMachine));
				}
			}
			else if (methodHandle.MethodDeclarationId == MethodIds.TemporaryFileTransferType_GenerateFileForRead)
			{
				var methodResult = await methods.GenerateFileForReadAsync(
					context,
					this,
					inputArguments[0],
					context.CancellationToken).ConfigureAwait(false);

				result = methodResult.StatusCode;

				if (result.IsGood())
				{
					outputArguments.Add(new Variant(methodResult.FileNodeId));
					outputArguments.Add(new Variant(methodResult.FileHandle));
					outputArguments.Add(new Variant(methodResult.CompletionStateMachine));
				}
			}
			else if (methodHandle.MethodDeclarationId == MethodIds.TemporaryFileTransferType_GenerateFileForWrite)
			{
				var methodResult = await methods.GenerateFileForWriteAsync(
					context,
					this,
					inputArguments[0],
					context.CancellationToken).ConfigureAwait(false);

				result = methodResult.StatusCode;

				if (result.IsGood())
				{
					outputArguments.Add(new Variant(methodResult.FileNodeId));
					outputArguments.Add(new Variant(methodResult.FileHandle));
				}
			}
			else
			{
				result = StatusCodes.BadMethodInvalid;
			}

			return new CallMethodResult
			{
				StatusCode = result,
				InputArgumentResults = inputArgumentResults,
				OutputArguments = outputArguments
			};
		}
		#endregion

		#region Public Types

		/// <summary>
		/// The result of the CloseAndCommit request.
		/// </summary>
		public struct CloseAndCommitAsyncResult
		{
			/// <summary>
			/// Overall operation result.
			/// </summary>
			public StatusCode StatusCode;

			/// <summary>
			/// The ObjectTypeId of the StateMachine created on the server. A null NodeId is returned if if the Server failed.
			/// </summary>
			public NodeId CompletionStateMachine;
		}

		/// <summary>
		/// The result of the GenerateFileForRead request.
		/// </summary>
		public struct GenerateFileForReadAsyncResult
		{
			/// <summary>
			/// Overall operation result.
			/// </summary>
			public StatusCode StatusCode;

			/// <summary>
			/// The NodeId of the file node instance used for the file transfer operation. The node shall be visible to the Client during the transfer.
			/// </summary>
			public NodeId FileNodeId;

			/// <summary>
			/// The Variant that represents a valid file handle for locking a file and further operations on it.
			/// </summary>
			public uint FileHandle;

			/// <summary>
			/// The ObjectTypeId of the StateMachine created on the server. A null NodeId is returned if if the Server failed.
			/// </summary>
			public NodeId CompletionStateMachine;
		}

		/// <summary>
		/// The result of the GenerateFileForWrite request.
		/// </summary>
		public struct GenerateFileForWriteAsyncResult
		{
			/// <summary>
			/// Overall operation result.
			/// </summary>
			public StatusCode StatusCode;

			/// <summary>
			/// The NodeId of the file node instance used for the file transfer operation. The node shall be visible to the Client during the transfer.
			/// </summary>
			public NodeId FileNodeId;

			/// <summary>
			/// The Variant that represents a valid file handle for locking a file and further operations on it.
			/// </summary>
			public uint FileHandle;
		}
		#endregion

		#region Private Fields

		/// <summary>Value of the ClientProcessingTimeout component.</summary>
		private double m_ClientProcessingTimeout;
		#endregion
	}
	#endif
	#endregion

	#region TransactionDiagnosticsModel Class
	#if (!OPCUA_EXCLUDE_TransactionDiagnosticsModel)

	/// <summary>
	/// A concrete node type used to work with the corresponding object.
	/// </summary>
	[UaTypeDefinition(NodeId = 32286u, NamespaceUri = NamespaceUris.OpcUa)]
	public class TransactionDiagnosticsModel : BaseObjectModel
	{
		#region Constructors

		/// <summary>
		/// Initializes the object with its default attribute values.
		/// </summary>
		public TransactionDiagnosticsModel()
		: this(null, null)
		{
		}

		/// <summary>
		/// Initializes the object with specified template.
		/// </summary>
		/// <param name="template">The template to copy from.</param>
		/// <param name="dummy">Dummy argument.</param>
		public TransactionDiagnosticsModel(TransactionDiagnosticsModel template, DummyArgument dummy = null)
		: base(template, null)
		{
			if (template != null)
			{
				AffectedCertificateGroups = template.AffectedCertificateGroups == null ? null : template.AffectedCertificateGroups.Clone() as NodeId[];
				AffectedTrustLists = template.AffectedTrustLists == null ? null : template.AffectedTrustLists.Clone() as NodeId[];
				EndTime = template.EndTime;
				Errors = template.Errors == null ? null : template.Errors.Clone() as TransactionErrorType[];
				Result = template.Result;
				StartTime = template.StartTime;
			}
		}
		#endregion

		#region Public Members

		/// <summary>
		/// The local value of the AffectedCertificateGroups component.
		/// </summary>
		[UaInstanceDeclaration(NamespaceUri = NamespaceUris.OpcUa)]
		public NodeId[] AffectedCertificateGroups
		{
			get { return m_AffectedCertificateGroups; }

			set
			{
				SetField(ref m_AffectedCertificateGroups, value, "AffectedCertificateGroups");
			}
		}
		
		/// <summary>
		/// The local value of the AffectedTrustLists component.
		/// </summary>
		[UaInstanceDeclaration(NamespaceUri = NamespaceUris.OpcUa)]
		public NodeId[] AffectedTrustLists
		{
			get { return m_AffectedTrustLists; }

			set
			{
				SetField(ref m_AffectedTrustLists, value, "AffectedTrustLists");
			}
		}
		
		/// <summary>
		/// The local value of the EndTime component.
		/// </summary>
		[UaInstanceDeclaration(NamespaceUri = NamespaceUris.OpcUa)]
		public DateTime EndTime
		{
			get { return m_EndTime; }

			set
			{
				SetField(ref m_EndTime, value, "EndTime");
			}
		}
		
		/// <summary>
		/// The local value of the Errors component.
		/// </summary>
		[UaInstanceDeclaration(NamespaceUri = NamespaceUris.OpcUa)]
		public TransactionErrorType[] Errors
		{
			get { return m_Errors; }

			set
			{
				SetField(ref m_Errors, value, "Errors");
			}
		}
		
		/// <summary>
		/// The local value of the Result component.
		/// </summary>
		[UaInstanceDeclaration(NamespaceUri = NamespaceUris.OpcUa)]
		public StatusCode Result
		{
			get { return m_Result; }

			set
			{
				SetField(ref m_Result, value, "Result");
			}
		}
		
		/// <summary>
		/// The local value of the StartTime component.
		/// </summary>
		[UaInstanceDeclaration(NamespaceUri = NamespaceUris.OpcUa)]
		public DateTime StartTime
		{
			get { return m_StartTime; }

			set
			{
				SetField(ref m_StartTime, value, "StartTime");
			}
		}
		#endregion

		#region Private Fields

		/// <summary>Value of the AffectedCertificateGroups component.</summary>
		private NodeId[] m_AffectedCertificateGroups;
		
		/// <summary>Value of the AffectedTrustLists component.</summary>
		private NodeId[] m_AffectedTrustLists;
		
		/// <summary>Value of the EndTime component.</summary>
		private DateTime m_EndTime;
		
		/// <summary>Value of the Errors component.</summary>
		private TransactionErrorType[] m_Errors;
		
		/// <summary>Value of the Result component.</summary>
		private StatusCode m_Result;
		
		/// <summary>Value of the StartTime component.</summary>
		private DateTime m_StartTime;
		#endregion
	}
	#endif
	#endregion
}
