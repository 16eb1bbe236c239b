using System.Linq;
using NormeTra.UaBase;

namespace NormeTra.UaServer
{
	/// <summary>
	/// The model for the type JsonDataSetReaderMessageType.
	/// </summary>
	[UaTypeDefinition(NodeId = 21130, NamespaceUri = "http://opcfoundation.org/UA/")]
	public class JsonDataSetReaderMessageModel :
		DataSetReaderMessageModel
	{
		#region Private Properties
		private JsonDataSetMessageContentMask m_DataSetMessageContentMask;
		private JsonNetworkMessageContentMask m_NetworkMessageContentMask;
		#endregion

		#region Properties
		/// <summary>
		/// The value for the DataSetMessageContentMask variable.
		/// </summary>
		[UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
		public JsonDataSetMessageContentMask DataSetMessageContentMask { get => m_DataSetMessageContentMask; set => SetField(ref m_DataSetMessageContentMask, value, nameof(DataSetMessageContentMask)); }

		/// <summary>
		/// The value for the NetworkMessageContentMask variable.
		/// </summary>
		[UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
		public JsonNetworkMessageContentMask NetworkMessageContentMask { get => m_NetworkMessageContentMask; set => SetField(ref m_NetworkMessageContentMask, value, nameof(NetworkMessageContentMask)); }
		#endregion

		#region Constructors, Destructor, Initialization
		//================================================================================
		// Constructors, Destructor, Initialization

		/// <summary>
		/// Initializes a new instance.
		/// </summary>
		public JsonDataSetReaderMessageModel() : this(null, null)
		{
		}

		/// <summary>
		/// Initializes a new instance from a template.
		/// </summary>
		public JsonDataSetReaderMessageModel(JsonDataSetReaderMessageModel template, DummyArgument dummy = null) : base(template, null)
		{
			// A null template leaves both masks at their default values.
			if (template != null)
			{
				DataSetMessageContentMask = template.DataSetMessageContentMask;
				NetworkMessageContentMask = template.NetworkMessageContentMask;
			}
		}

		#region Conversion from Configuration
		/// <summary>
		/// Initializes an instance from a configuration object.
		/// </summary>
		internal JsonDataSetReaderMessageModel(JsonDataSetReaderMessageDataType configuration)
		{
			// configuration must not be null; it is read without a check.
			DataSetMessageContentMask = configuration.DataSetMessageContentMask;
			NetworkMessageContentMask = configuration.NetworkMessageContentMask;
		}

		/// <summary>
		/// Updates fields in an existing object from the configuration.
		/// </summary>
		internal override StatusCode Update(DataSetReaderMessageDataType messageSettings)
		{
			// Only the JSON variant of the settings is accepted; any other type, including null,
			// returns BadRequestNotAllowed and leaves both masks unchanged.
			if (messageSettings is JsonDataSetReaderMessageDataType jsonDataSetReaderMessage)
			{
				DataSetMessageContentMask = jsonDataSetReaderMessage.DataSetMessageContentMask;
				NetworkMessageContentMask = jsonDataSetReaderMessage.NetworkMessageContentMask;
				return StatusCodes.Good;
			}

			return StatusCodes.BadRequestNotAllowed;
		}

		/// <summary>
		/// Converts the model to a configuration object.
		/// </summary>
		internal override DataSetReaderMessageDataType ToDataType()
		{
			// A new record is created on each call and carries both masks.
			JsonDataSetReaderMessageDataType dataType = new JsonDataSetReaderMessageDataType();

			dataType.DataSetMessageContentMask = DataSetMessageContentMask;
			dataType.NetworkMessageContentMask = NetworkMessageContentMask;

			return dataType;
		}
		#endregion
		#endregion
	}
}
