using System;
using System.Collections.Generic;
using System.Collections.Concurrent;
using System.Threading;
using System.Threading.Tasks;
using NormeTra.UaBase;

namespace NormeTra.UaServer
{
	#region AlarmMetricsModel Class
	#if (!OPCUA_EXCLUDE_AlarmMetricsModel)
	/// <summary>
	/// A common object that identifies element for metrics of the alarms monitoring of the source.
	/// </summary>
	[UaTypeDefinition(NodeId = 17279u, NamespaceUri = "http://opcfoundation.org/UA/")]
	public class AlarmMetricsModel : BaseObjectModel, IMethodDispatcher
	{
		#region Constructors
		/// <summary>
		/// Initializes the object
		/// </summary>
		public AlarmMetricsModel()
		:
			this(null)
		{
		}

		/// <summary>
		/// Initializes the object with a template
		/// </summary>
		public AlarmMetricsModel(AlarmMetricsModel template, DummyArgument dummy = null)
		:
			base(template)
		{
			if (template == null)
			{
				AverageAlarmRate = new AlarmRateVariableModel();
				CurrentAlarmRate = new AlarmRateVariableModel();
				MaximumAlarmRate = new AlarmRateVariableModel();
				return;
			}

			AlarmCount = template.AlarmCount;
			AverageAlarmRate = new AlarmRateVariableModel(template.AverageAlarmRate, null);
			CurrentAlarmRate = new AlarmRateVariableModel(template.CurrentAlarmRate, null);
			MaximumActiveState = template.MaximumActiveState;
			MaximumAlarmRate = new AlarmRateVariableModel(template.MaximumAlarmRate, null);
			MaximumReAlarmCount = template.MaximumReAlarmCount;
			MaximumUnAck = template.MaximumUnAck;
			StartTime = template.StartTime;
		}
		#endregion

		#region Public Properties
		/// <summary>
		/// A value for number of all alarms on the source that have reported to the monitoring process since the monitoring started or ResetMetrics was called.
		/// </summary>
		[UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
		public UInt32 AlarmCount
		{
			get
			{
				return m_AlarmCount;
			}

			set
			{
				SetField(ref m_AlarmCount, value, "AlarmCount");
			}
		}

		/// <summary>
		/// A value for the average rate of the alarms since the monitoring started or ResetMetrics was called.
		/// </summary>
		[UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
		public AlarmRateVariableModel AverageAlarmRate {get; set;}

		/// <summary>
		/// A value for the rate of the alarms over the last LastMetricsResetDuration duration.
		/// </summary>
		[UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
		public AlarmRateVariableModel CurrentAlarmRate {get; set;}

		/// <summary>
		/// A value for the maximum number of conditions that are active at the same time since the monitoring started or ResetMetrics was called.
		/// </summary>
		[UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
		public double MaximumActiveState
		{
			get
			{
				return m_MaximumActiveState;
			}

			set
			{
				SetField(ref m_MaximumActiveState, value, "MaximumActiveState");
			}
		}

		/// <summary>
		/// A value for the maximum rate of the alarms since the monitoring started or ResetMetrics was called.
		/// </summary>
		[UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
		public AlarmRateVariableModel MaximumAlarmRate {get; set;}

		/// <summary>
		/// A value for the maximum number of ReAlarm() calls for an alarm since the monitoring started or ResetMetrics was called.
		/// </summary>
		[UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
		public UInt32 MaximumReAlarmCount
		{
			get
			{
				return m_MaximumReAlarmCount;
			}

			set
			{
				SetField(ref m_MaximumReAlarmCount, value, "MaximumReAlarmCount");
			}
		}

		/// <summary>
		/// A value for the maximum number of conditions that are unacknowledged at the same time since the monitoring started or ResetMetrics was called.
		/// </summary>
		[UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
		public double MaximumUnAck
		{
			get
			{
				return m_MaximumUnAck;
			}

			set
			{
				SetField(ref m_MaximumUnAck, value, "MaximumUnAck");
			}
		}

		/// <summary>
		/// A value of the time when the monitoring was started.
		/// </summary>
		[UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
		public DateTime StartTime
		{
			get
			{
				return m_StartTime;
			}

			set
			{
				SetField(ref m_StartTime, value, "StartTime");
			}
		}
		#endregion

		#region CallMethod Support
		/// <summary>
		/// Returns the method dispatcher for the specified method.
		/// </summary>
		public virtual CallMethodEventHandler GetMethodDispatcher(
			RequestContext context,
			NodeId objectId,
			NodeId methodId)
		{
			return DispatchMethod;
		}

		/// <summary>
		/// Returns the async method dispatcher for the specified method.
		/// </summary>
		public virtual CallAsyncMethodEventHandler GetAsyncMethodDispatcher(
			RequestContext context,
			NodeId objectId,
			NodeId methodId)
		{
			return DispatchMethodAsync;
		}

		/// <summary>
		/// Invokes the method synchronously.
		/// </summary>
		public virtual StatusCode DispatchMethod(
			RequestContext context,
			MethodHandle methodHandle,
			IList<Variant> inputArguments,
			List<StatusCode> inputArgumentResults,
			List<Variant> outputArguments)
		{
			// get the interface that implements the methods.
			IAlarmMetricsMethods methods = AlarmMetricsMethods;

			// the node itself may implement the methods.
			if (methods == null)
			{
				methods = this as IAlarmMetricsMethods;
			}

			// all methods are optional.
			if (methods == null)
			{
				return StatusCodes.BadUserAccessDenied;
			}

			// invoke Reset.

			if (methodHandle.MethodDeclarationId == MethodIds.AlarmMetricsType_Reset)
			{
				var result = methods.Reset(context, this);

				return result;
			}
			return StatusCodes.BadMethodInvalid;
		}

		/// <summary>
		/// A node that provides the methods for the instance (overrides any methods defined on the instance node).
		/// </summary>
		public IAlarmMetricsMethods AlarmMetricsMethods
		{ 
			get; 
			set;
		}

		/// <summary>
		/// A node that provides the async methods for the instance (overrides any async method defined on the instance node).
		/// </summary>
		public IAlarmMetricsAsyncMethods AlarmMetricsAsyncMethods
		{ 
			get; 
			set;
		}

		/// <summary>
		/// Invokes the method asynchronously.
		/// </summary>
		public virtual async Task<CallMethodResult> DispatchMethodAsync(
			RequestContext context,
			MethodHandle methodHandle,
			IList<Variant> inputArguments)
		{
			// get the interface that implements the methods.
			IAlarmMetricsAsyncMethods methods = AlarmMetricsAsyncMethods ?? this as IAlarmMetricsAsyncMethods;

			StatusCode result;
			StatusCodeCollection inputArgumentResults = new StatusCodeCollection();
			VariantCollection outputArguments = new VariantCollection();

			// all methods are optional.
			if (methods == null)
			{
				return new CallMethodResult()
				{
					StatusCode = StatusCodes.BadNotSupported,
					InputArgumentResults = inputArgumentResults,
					OutputArguments = outputArguments
				};
			}

			// invoke Reset.
			if (methodHandle.MethodDeclarationId == MethodIds.AlarmMetricsType_Reset)
			{
				result = await methods.ResetAsync(context, this, context.CancellationToken).ConfigureAwait(false);
			}
			else
			{
				result = StatusCodes.BadMethodInvalid;					
			}

			return new CallMethodResult()
			{
				StatusCode = result,
				InputArgumentResults = inputArgumentResults,
				OutputArguments = outputArguments
			};
		}
		#endregion

		#region Private Fields
		private UInt32 m_AlarmCount;
		private double m_MaximumActiveState;
		private UInt32 m_MaximumReAlarmCount;
		private double m_MaximumUnAck;
		private DateTime m_StartTime;
		#endregion
	}
	#endif
	#endregion
}
