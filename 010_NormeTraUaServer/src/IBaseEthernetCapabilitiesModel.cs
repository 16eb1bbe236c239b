using System.Collections.Concurrent;
using NormeTra.UaBase;

namespace NormeTra.UaServer
{
	#region IBaseEthernetCapabilitiesModel Class
	#if (!OPCUA_EXCLUDE_IBaseEthernetCapabilitiesModel)
	/// <summary>
	/// Identifies the capabilities of the interface.
	/// </summary>
	[UaTypeDefinition(NodeId = 24167u, NamespaceUri = "http://opcfoundation.org/UA/")]
	public class IBaseEthernetCapabilitiesModel : BaseInterfaceModel
	{
		#region Constructors
		/// <summary>
		/// Initializes the object
		/// </summary>
		public IBaseEthernetCapabilitiesModel()
		:
			this(null)
		{
		}

		/// <summary>
		/// Initializes the object with a template
		/// </summary>
		public IBaseEthernetCapabilitiesModel(IBaseEthernetCapabilitiesModel template, DummyArgument dummy = null)
		:
			base(template)
		{
			if (template != null)
			{
				VlanTagCapable = template.VlanTagCapable;
			}
		}
		#endregion

		#region Public Properties
		/// <summary>
		/// Identifies if the interface supports VLAN.
		/// </summary>
		[UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
		public bool VlanTagCapable
		{
			get
			{
				return m_VlanTagCapable;
			}

			set
			{
				SetField(ref m_VlanTagCapable, value, "VlanTagCapable");
			}
		}
		#endregion

		#region Private Fields
		private bool m_VlanTagCapable;
		#endregion
	}
	#endif
	#endregion
}
