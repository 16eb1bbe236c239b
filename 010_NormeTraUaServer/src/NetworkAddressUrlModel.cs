using System.Linq;
using NormeTra.UaBase;

namespace NormeTra.UaServer
{
	/// <summary>
	/// The model for the type NetworkAddressUrlType.
	/// </summary>
	[UaTypeDefinition(NodeId = 21147, NamespaceUri = "http://opcfoundation.org/UA/")]
	public class NetworkAddressUrlModel
		: NetworkAddressModel
	{
		#region Private Properties
		private string m_Url;
		#endregion

		#region Properties
		/// <summary>
		/// The value for the Url variable.
		/// </summary>
		[UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
		public string Url { get => m_Url; set => SetField(ref m_Url, value, nameof(Url)); }
		#endregion
		#region Constructors, Destructor, Initialization
		//================================================================================
		// Constructors, Destructor, Initialization

		/// <summary>
		/// Initializes a new instance.
		/// </summary>
		public NetworkAddressUrlModel() : this(null, null)
		{
		}

		/// <summary>
		/// Initializes a new instance from a template.
		/// </summary>
		public NetworkAddressUrlModel(NetworkAddressUrlModel template, DummyArgument dummy = null) : base(template, null)
		{
			// The base constructor has already copied NetworkInterface; only Url is added here.
			if (template != null)
			{
				Url = template.Url;
			}
		}

		#region Conversion from Configuration
		/// <summary>
		/// Updates fields in an existing object from the configuration.
		/// </summary>
		internal override StatusCode Update(NetworkAddressDataType networkAddress)
		{
			// The base Update is not called, so the network interface is set here as well.
			if (networkAddress is NetworkAddressUrlDataType url)
			{
				NetworkInterface.Value = url.NetworkInterface;
				Url = url.Url;
				return StatusCodes.Good;
			}

			// Any other record type, including null, returns BadRequestNotAllowed and leaves both
			// values unchanged.
			return StatusCodes.BadRequestNotAllowed;
		}

		/// <summary>
		/// Converts the model to a configuration object.
		/// </summary>
		internal override NetworkAddressDataType ToDataType()
		{
			// A new record is created on each call and carries both the interface and the Url.
			NetworkAddressUrlDataType dataType = new NetworkAddressUrlDataType();

			dataType.NetworkInterface = NetworkInterface.Value;
			dataType.Url = Url;

			return dataType;
		}
		#endregion
		#endregion
	}
}
