using System.Collections.Concurrent;
using NormeTra.UaBase;

namespace NormeTra.UaServer
{
	#region IIeeeBaseTsnStatusStreamModel Class
	#if (!OPCUA_EXCLUDE_IIeeeBaseTsnStatusStreamModel)
	/// <summary>
	/// An interface that identifies stream status.
	/// </summary>
	[UaTypeDefinition(NodeId = 24183u, NamespaceUri = "http://opcfoundation.org/UA/")]
	public class IIeeeBaseTsnStatusStreamModel : BaseInterfaceModel
	{
		#region Constructors
		/// <summary>
		/// Initializes the object
		/// </summary>
		public IIeeeBaseTsnStatusStreamModel()
		:
			this(null)
		{
		}

		/// <summary>
		/// Initializes the object with a template
		/// </summary>
		public IIeeeBaseTsnStatusStreamModel(IIeeeBaseTsnStatusStreamModel template, DummyArgument dummy = null)
		:
			base(template)
		{
			if (template != null)
			{
				FailureCode = template.FailureCode;
				FailureSystemIdentifier = template.FailureSystemIdentifier == null?null:template.FailureSystemIdentifier.Clone() as Matrix;
				if (template.ListenerStatus.HasValue)
					ListenerStatus = template.ListenerStatus;
				if (template.TalkerStatus.HasValue)
					TalkerStatus = template.TalkerStatus;
			}
		}
		#endregion

		#region Public Properties
		/// <summary>
		/// Indicates the failure reason for a talker.
		/// </summary>
		[UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
		public TsnFailureCode FailureCode
		{
			get
			{
				return m_FailureCode;
			}

			set
			{
				SetField(ref m_FailureCode, value, "FailureCode");
			}
		}

		/// <summary>
		/// Indicates the system identifier for a talker.
		/// </summary>
		[UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
		public Matrix FailureSystemIdentifier
		{
			get
			{
				return m_FailureSystemIdentifier;
			}

			set
			{
				SetField(ref m_FailureSystemIdentifier, value, "FailureSystemIdentifier");
			}
		}

		/// <summary>
		/// Property indicating the listener status of a stream.
		/// </summary>
		[UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
		public TsnListenerStatus? ListenerStatus
		{
			get
			{
				return m_ListenerStatus;
			}

			set
			{
				SetField(ref m_ListenerStatus, value, "ListenerStatus");
			}
		}

		/// <summary>
		/// Property indicating the talker status of a stream.
		/// </summary>
		[UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
		public TsnTalkerStatus? TalkerStatus
		{
			get
			{
				return m_TalkerStatus;
			}

			set
			{
				SetField(ref m_TalkerStatus, value, "TalkerStatus");
			}
		}
		#endregion

		#region Private Fields
		private TsnFailureCode m_FailureCode;
		private Matrix m_FailureSystemIdentifier;
		private TsnListenerStatus? m_ListenerStatus;
		private TsnTalkerStatus? m_TalkerStatus;
		#endregion
	}
	#endif
	#endregion
}
