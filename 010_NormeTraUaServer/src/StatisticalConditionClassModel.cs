using System.Collections.Concurrent;
using NormeTra.UaBase;

namespace NormeTra.UaServer
{
	#region StatisticalConditionClassModel Class
	#if (!OPCUA_EXCLUDE_StatisticalConditionClassModel)
	/// <summary>
	/// Indicates that the entity reports states relating to statistics.
	/// </summary>
	[UaTypeDefinition(NodeId = 18665u, NamespaceUri = "http://opcfoundation.org/UA/")]
	public class StatisticalConditionClassModel : BaseConditionClassModel
	{
		#region Constructors
		/// <summary>
		/// Initializes the object
		/// </summary>
		public StatisticalConditionClassModel()
		:
			this(null)
		{
		}

		/// <summary>
		/// Initializes the object with a template
		/// </summary>
		public StatisticalConditionClassModel(StatisticalConditionClassModel template, DummyArgument dummy = null)
		:
			base(template)
		{
		}
		#endregion
	}
	#endif
	#endregion
}
