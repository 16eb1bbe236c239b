using System.Linq;
using NormeTra.UaBase;

namespace NormeTra.UaServer
{
	/// <summary>
	/// The model for the type NetworkAddressType.
	/// </summary>
	[UaTypeDefinition(NodeId = 21145, NamespaceUri = "http://opcfoundation.org/UA/")]
	public class NetworkAddressModel
		: BaseObjectModel
	{
		#region Properties
		/// <summary>
		/// The value for the NetworkInterface variable.
		/// </summary>
		[UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
		public SelectionListModel<string> NetworkInterface { get; set; }
		#endregion

		#region Constructors, Destructor, Initialization
		//================================================================================
		// Constructors, Destructor, Initialization

		/// <summary>
		/// Initializes a new instance.
		/// </summary>
		public NetworkAddressModel() : this(null, null)
		{
		}

		/// <summary>
		/// Initializes a new instance from a template.
		/// </summary>
		public NetworkAddressModel(NetworkAddressModel template, DummyArgument dummy = null) : base(template, null)
		{
			// Every instance gets its own selection list, so object initializers such as those in
			// Create can set its Value without a null check.
			if (template == null)
			{
				NetworkInterface = new SelectionListModel<string>();
				return;
			}

			// Built from the template's list rather than sharing the same instance.
			NetworkInterface = new SelectionListModel<string>(template.NetworkInterface);
		}

		#region Conversion from Configuration
		/// <summary>
		/// Creates a suitable model object given a configuration structure.
		/// </summary>
		internal static NetworkAddressModel Create(NetworkAddressDataType networkAddress)
		{
			// The URL subtype is tested first, since it would also match the base-type branch
			// below.
			if (networkAddress is NetworkAddressUrlDataType url)
			{
				return new NetworkAddressUrlModel()
				{
					Url = url.Url,
					NetworkInterface = { Value = networkAddress.NetworkInterface }
				};
			}

			// A null record yields a null model.
			if (networkAddress != null)
			{
				return new NetworkAddressModel()
				{
					NetworkInterface = { Value = networkAddress.NetworkInterface }
				};
			}

			return null;
		}

		/// <summary>
		/// Updates fields in an existing object from the configuration.
		/// </summary>
		internal virtual StatusCode Update(NetworkAddressDataType networkAddress)
		{
			// No type check, so any address record is accepted; a null record throws.
			NetworkInterface.Value = networkAddress.NetworkInterface;
			return StatusCodes.Good;
		}

		/// <summary>
		/// Converts the model to a configuration object.
		/// </summary>
		internal virtual NetworkAddressDataType ToDataType()
		{
			// A plain network address produces no configuration record; NetworkAddressUrlModel
			// overrides this.
			return null;
		}
		#endregion
		#endregion
	}
}
