using System.Collections.Concurrent;
using NormeTra.UaBase;

namespace NormeTra.UaServer
{
	#region IIeeeAutoNegotiationStatusModel Class
	#if (!OPCUA_EXCLUDE_IIeeeAutoNegotiationStatusModel)
	/// <summary>
	/// An interface that identifies properties for exposing negotiation statuses of the physical interface.
	/// </summary>
	[UaTypeDefinition(NodeId = 24233u, NamespaceUri = "http://opcfoundation.org/UA/")]
	public class IIeeeAutoNegotiationStatusModel : BaseInterfaceModel
	{
		#region Constructors
		/// <summary>
		/// Initializes the object
		/// </summary>
		public IIeeeAutoNegotiationStatusModel()
		:
			this(null)
		{
		}

		/// <summary>
		/// Initializes the object with a template
		/// </summary>
		public IIeeeAutoNegotiationStatusModel(IIeeeAutoNegotiationStatusModel template, DummyArgument dummy = null)
		:
			base(template)
		{
			if (template != null)
			{
				NegotiationStatus = template.NegotiationStatus;
			}
		}
		#endregion

		#region Public Properties
		/// <summary>
		/// Property that is the actual negotiated status.
		/// </summary>
		[UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
		public NegotiationStatus NegotiationStatus
		{
			get
			{
				return m_NegotiationStatus;
			}

			set
			{
				SetField(ref m_NegotiationStatus, value, "NegotiationStatus");
			}
		}
		#endregion

		#region Private Fields
		private NegotiationStatus m_NegotiationStatus;
		#endregion
	}
	#endif
	#endregion
}
