using System.Linq;
using NormeTra.UaBase;

namespace NormeTra.UaServer
{
	/// <summary>
	/// The model for the type JsonWriterGroupMessageType.
	/// </summary>
	[UaTypeDefinition(NodeId = 21126, NamespaceUri = "http://opcfoundation.org/UA/")]
	public class JsonWriterGroupMessageModel :
		WriterGroupMessageModel
	{
		#region Private Properties
		private JsonNetworkMessageContentMask m_NetworkMessageContentMask;
		#endregion

		#region Properties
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
		public JsonWriterGroupMessageModel() : this(null, null)
		{
		}

		/// <summary>
		/// Initializes a new instance from a template.
		/// </summary>
		public JsonWriterGroupMessageModel(JsonWriterGroupMessageModel template, DummyArgument dummy = null) : base(template, null)
		{
			// A null template leaves the mask at its default value.
			if (template != null)
			{
				NetworkMessageContentMask = template.NetworkMessageContentMask;
			}
		}

		#region Conversion from Configuration
		/// <summary>
		/// Initializes an instance from a configuration object.
		/// </summary>
		internal JsonWriterGroupMessageModel(JsonWriterGroupMessageDataType configuration)
		{
			// configuration must not be null; it is read without a check.
			NetworkMessageContentMask = configuration.NetworkMessageContentMask;
		}

		/// <summary>
		/// Updates fields in an existing object from the configuration.
		/// </summary>
		internal override StatusCode Update(WriterGroupMessageDataType messageSettings)
		{
			// A mismatched type returns before anything changes, so the base fields are left
			// untouched too.
			if (messageSettings is JsonWriterGroupMessageDataType jsonWriterGroupMessage)
			{
				NetworkMessageContentMask = jsonWriterGroupMessage.NetworkMessageContentMask;
				// Unlike the reader and writer message models, the base class also updates its
				// fields from the same record, and its status becomes the result.
				return base.Update(messageSettings);
			}

			return StatusCodes.BadRequestNotAllowed;
		}

		/// <summary>
		/// Converts the model to a configuration object.
		/// </summary>
		internal override WriterGroupMessageDataType ToDataType()
		{
			// A new record is created on each call and carries only the NetworkMessageContentMask.
			JsonWriterGroupMessageDataType dataType = new JsonWriterGroupMessageDataType();

			dataType.NetworkMessageContentMask = NetworkMessageContentMask;

			return dataType;
		}
		#endregion
		#endregion
	}
}
