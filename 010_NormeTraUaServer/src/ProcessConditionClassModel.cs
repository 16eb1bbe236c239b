using System.Collections.Concurrent;
using NormeTra.UaBase;

namespace NormeTra.UaServer
{
	#region ProcessConditionClassModel Class
	#if (!OPCUA_EXCLUDE_ProcessConditionClassModel)
	/// <summary>
	/// Indicates that the entity advises process-related action.
	/// </summary>
	[UaTypeDefinition(NodeId = 11164u, NamespaceUri = "http://opcfoundation.org/UA/")]
	public class ProcessConditionClassModel : BaseConditionClassModel
	{
		#region Constructors
		/// <summary>
		/// Initializes the object
		/// </summary>
		public ProcessConditionClassModel()
		:
			this(null)
		{
		}

		/// <summary>
		/// Initializes the object with a template
		/// </summary>
		public ProcessConditionClassModel(ProcessConditionClassModel template, DummyArgument dummy = null)
		:
			base(template)
		{
		}
		#endregion
	}
	#endif
	#endregion
}
