using System.Collections.Concurrent;
using NormeTra.UaBase;

namespace NormeTra.UaServer
{
	#region HighlyManagedAlarmConditionClassModel Class
	#if (!OPCUA_EXCLUDE_HighlyManagedAlarmConditionClassModel)
	/// <summary>
	/// Indicates that the entity advises a human response as high priority.
	/// </summary>
	[UaTypeDefinition(NodeId = 17219u, NamespaceUri = "http://opcfoundation.org/UA/")]
	public class HighlyManagedAlarmConditionClassModel : BaseConditionClassModel
	{
		#region Constructors
		/// <summary>
		/// Initializes the object
		/// </summary>
		public HighlyManagedAlarmConditionClassModel()
		:
			this(null)
		{
		}

		/// <summary>
		/// Initializes the object with a template
		/// </summary>
		public HighlyManagedAlarmConditionClassModel(HighlyManagedAlarmConditionClassModel template, DummyArgument dummy = null)
		:
			base(template)
		{
		}
		#endregion
	}
	#endif
	#endregion
}
