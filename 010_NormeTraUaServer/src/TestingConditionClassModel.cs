using System.Collections.Concurrent;
using NormeTra.UaBase;

namespace NormeTra.UaServer
{
	#region TestingConditionClassModel Class
	#if (!OPCUA_EXCLUDE_TestingConditionClassModel)
	/// <summary>
	/// Indicates that the entity is performing a test.
	/// </summary>
	[UaTypeDefinition(NodeId = 17221u, NamespaceUri = "http://opcfoundation.org/UA/")]
	public class TestingConditionClassModel : BaseConditionClassModel
	{
		#region Constructors
		/// <summary>
		/// Initializes the object
		/// </summary>
		public TestingConditionClassModel()
		:
			this(null)
		{
		}

		/// <summary>
		/// Initializes the object with a template
		/// </summary>
		public TestingConditionClassModel(TestingConditionClassModel template, DummyArgument dummy = null)
		:
			base(template)
		{
		}
		#endregion
	}
	#endif
	#endregion
}
