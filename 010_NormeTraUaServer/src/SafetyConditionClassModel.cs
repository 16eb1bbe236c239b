using System.Collections.Concurrent;
using NormeTra.UaBase;

namespace NormeTra.UaServer
{
	#region SafetyConditionClassModel Class
	#if (!OPCUA_EXCLUDE_SafetyConditionClassModel)
	/// <summary>
	/// Indicates that the entity advises human intervention for the purpose of avoiding injury.
	/// </summary>
	[UaTypeDefinition(NodeId = 17218u, NamespaceUri = "http://opcfoundation.org/UA/")]
	public class SafetyConditionClassModel : BaseConditionClassModel
	{
		#region Constructors
		/// <summary>
		/// Initializes the object
		/// </summary>
		public SafetyConditionClassModel()
		:
			this(null)
		{
		}

		/// <summary>
		/// Initializes the object with a template
		/// </summary>
		public SafetyConditionClassModel(SafetyConditionClassModel template, DummyArgument dummy = null)
		:
			base(template)
		{
		}
		#endregion
	}
	#endif
	#endregion
}
