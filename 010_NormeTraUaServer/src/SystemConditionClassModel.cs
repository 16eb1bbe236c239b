using System.Collections.Concurrent;
using NormeTra.UaBase;

namespace NormeTra.UaServer
{
	#region SystemConditionClassModel Class
	#if (!OPCUA_EXCLUDE_SystemConditionClassModel)
	/// <summary>
	/// Indicates that the entity reports system-related states.
	/// </summary>
	[UaTypeDefinition(NodeId = 11166u, NamespaceUri = "http://opcfoundation.org/UA/")]
	public class SystemConditionClassModel : BaseConditionClassModel
	{
		#region Constructors
		/// <summary>
		/// Initializes the object
		/// </summary>
		public SystemConditionClassModel()
		:
			this(null)
		{
		}

		/// <summary>
		/// Initializes the object with a template
		/// </summary>
		public SystemConditionClassModel(SystemConditionClassModel template, DummyArgument dummy = null)
		:
			base(template)
		{
		}
		#endregion
	}
	#endif
	#endregion
}
