using System.Collections.Concurrent;
using NormeTra.UaBase;

namespace NormeTra.UaServer
{
	#region BaseConditionClassModel Class
	#if (!OPCUA_EXCLUDE_BaseConditionClassModel)
	/// <summary>
	/// The base ObjectType for conditions that are categorized into condition classes.
	/// </summary>
	[UaTypeDefinition(NodeId = 11163u, NamespaceUri = "http://opcfoundation.org/UA/")]
	public class BaseConditionClassModel : BaseObjectModel
	{
		#region Constructors
		/// <summary>
		/// Initializes the object
		/// </summary>
		public BaseConditionClassModel()
		:
			this(null)
		{
		}

		/// <summary>
		/// Initializes the object with a template
		/// </summary>
		public BaseConditionClassModel(BaseConditionClassModel template, DummyArgument dummy = null)
		:
			base(template)
		{
		}
		#endregion
	}
	#endif
	#endregion
}
