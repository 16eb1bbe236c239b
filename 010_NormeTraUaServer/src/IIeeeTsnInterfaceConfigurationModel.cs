using System;
using System.Collections.Concurrent;
using NormeTra.UaBase;

namespace NormeTra.UaServer
{
	#region IIeeeTsnInterfaceConfigurationModel Class
	#if (!OPCUA_EXCLUDE_IIeeeTsnInterfaceConfigurationModel)
	/// <summary>
	/// The IIeeeTsnInterfaceConfigurationType identifies interface name and mac address for TSN interface.
	/// </summary>
	[UaTypeDefinition(NodeId = 24188u, NamespaceUri = "http://opcfoundation.org/UA/")]
	public class IIeeeTsnInterfaceConfigurationModel : BaseInterfaceModel
	{
		#region Constructors
		/// <summary>
		/// Initializes the object
		/// </summary>
		public IIeeeTsnInterfaceConfigurationModel()
		:
			this(null)
		{
		}

		/// <summary>
		/// Initializes the object with a template
		/// </summary>
		public IIeeeTsnInterfaceConfigurationModel(IIeeeTsnInterfaceConfigurationModel template, DummyArgument dummy = null)
		:
			base(template)
		{
			if (template != null)
			{
				if (template.InterfaceName != null)
					InterfaceName = template.InterfaceName.Clone() as System.String;
				MacAddress = template.MacAddress == null?null:template.MacAddress.Clone() as System.String;
			}
		}
		#endregion

		#region Public Properties
		/// <summary>
		/// A property containing the interface name.
		/// </summary>
		[UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
		public string InterfaceName
		{
			get
			{
				return m_InterfaceName;
			}

			set
			{
				SetField(ref m_InterfaceName, value, "InterfaceName");
			}
		}

		/// <summary>
		/// A Property containing the interface mac address.
		/// </summary>
		[UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
		public string MacAddress
		{
			get
			{
				return m_MacAddress;
			}

			set
			{
				SetField(ref m_MacAddress, value, "MacAddress");
			}
		}
		#endregion

		#region Private Fields
		private string m_InterfaceName;
		private string m_MacAddress;
		#endregion
	}
	#endif
	#endregion
}
