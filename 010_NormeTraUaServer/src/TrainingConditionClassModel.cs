using System.Collections.Concurrent;
using NormeTra.UaBase;

namespace NormeTra.UaServer
{
	#region TrainingConditionClassModel Class
	#if (!OPCUA_EXCLUDE_TrainingConditionClassModel)
	/// <summary>
	/// Indicates that the entity is in training mode.
	/// </summary>
	[UaTypeDefinition(NodeId = 17220u, NamespaceUri = "http://opcfoundation.org/UA/")]
	public class TrainingConditionClassModel : BaseConditionClassModel
	{
		#region Constructors
		/// <summary>
		/// Initializes the object
		/// </summary>
		public TrainingConditionClassModel()
		:
			this(null)
		{
		}

		/// <summary>
		/// Initializes the object with a template
		/// </summary>
		public TrainingConditionClassModel(TrainingConditionClassModel template, DummyArgument dummy = null)
		:
			base(template)
		{
		}
		#endregion
	}
	#endif
	#endregion
}
