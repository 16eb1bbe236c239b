using System.Linq;
using NormeTra.UaBase;

namespace NormeTra.UaServer
{
	/// <summary>
	/// The model for the type JsonDataSetWriterMessageType.
	/// </summary>
	[UaTypeDefinition(NodeId = 21128, NamespaceUri = "http://opcfoundation.org/UA/")]
	public class JsonDataSetWriterMessageModel :
		DataSetWriterMessageModel
	{
		#region Private Properties
		private JsonDataSetMessageContentMask m_DataSetMessageContentMask;
		#endregion

		#region Properties
		/// <summary>
		/// The value for the DataSetMessageContentMask variable.
		/// </summary>
		[UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
		public JsonDataSetMessageContentMask DataSetMessageContentMask { get => m_DataSetMessageContentMask; set => SetField(ref m_DataSetMessageContentMask, value, nameof(DataSetMessageContentMask)); }
		#endregion

		#region Constructors, Destructor, Initialization
		//================================================================================
		// Constructors, Destructor, Initialization

		/// <summary>
		/// Initializes a new instance.
		/// </summary>
		public JsonDataSetWriterMessageModel() : this(null, null)
		{
		}

		/// <summary>
		/// Initializes a new instance from a template.
		/// </summary>
		public JsonDataSetWriterMessageModel(JsonDataSetWriterMessageModel template, DummyArgument dummy = null) : base(template, null)
		{
			// A null template leaves the mask at its default value.
			if (template != null)
			{
				DataSetMessageContentMask = template.DataSetMessageContentMask;
			}
		}

		#region Conversion from Configuration
		/// <summary>
		/// Initializes an instance from a configuration object.
		/// </summary>
		internal JsonDataSetWriterMessageModel(JsonDataSetWriterMessageDataType configuration)
		{
			// configuration must not be null; it is read without a check.
			DataSetMessageContentMask = configuration.DataSetMessageContentMask;
		}

		/// <summary>
		/// Updates fields in an existing object from the configuration.
		/// </summary>
		internal override StatusCode Update(DataSetWriterMessageDataType messageSettings)
		{
			// Any other settings type, including null, returns BadRequestNotAllowed and leaves the
			// mask unchanged.
			if (messageSettings is JsonDataSetWriterMessageDataType jsonDataSetWriterMessage)
			{
				DataSetMessageContentMask = jsonDataSetWriterMessage.DataSetMessageContentMask;
				return StatusCodes.Good;
			}

			return StatusCodes.BadRequestNotAllowed;
		}

		/// <summary>
		/// Converts the model to a configuration object.
		/// </summary>
		internal override DataSetWriterMessageDataType ToDataType()
		{
			// A new record is created on each call; only the DataSetMessageContentMask is carried
			// over.
			JsonDataSetWriterMessageDataType dataType = new JsonDataSetWriterMessageDataType();

			dataType.DataSetMessageContentMask = DataSetMessageContentMask;

			return dataType;
		}
		#endregion
		#endregion
	}
}
