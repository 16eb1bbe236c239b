using System.Collections.Concurrent;
using NormeTra.UaBase;

namespace NormeTra.UaServer
{
	#region MaintenanceConditionClassModel Class
	#if (!OPCUA_EXCLUDE_MaintenanceConditionClassModel)
	/// <summary>
	/// Indicates that the entity advises maintenance by human intervention.
	/// </summary>
	[UaTypeDefinition(NodeId = 11165u, NamespaceUri = "http://opcfoundation.org/UA/")]
	public class MaintenanceConditionClassModel : BaseConditionClassModel
	{
		#region Constructors
		/// <summary>
		/// Initializes the object
		/// </summary>
		public MaintenanceConditionClassModel()
		:
			this(null)
		{
		}

		/// <summary>
		/// Initializes the object with a template
		/// </summary>
		public MaintenanceConditionClassModel(MaintenanceConditionClassModel template, DummyArgument dummy = null)
		:
			base(template)
		{
		}
		#endregion
	}
	#endif
	#endregion
}
