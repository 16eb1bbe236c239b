using System.Collections.Concurrent;
using NormeTra.UaBase;

namespace NormeTra.UaServer
{
	#region AliasNameModel Class
	#if (!OPCUA_EXCLUDE_AliasNameModel)
	/// <summary>
	/// A type that represents an internal alias.
	/// </summary>
	[UaTypeDefinition(NodeId = 23455u, NamespaceUri = "http://opcfoundation.org/UA/")]
	public class AliasNameModel : BaseObjectModel
	{
		#region Constructors
		/// <summary>
		/// Initializes the object
		/// </summary>
		public AliasNameModel()
		:
			this(null)
		{
		}

		/// <summary>
		/// Initializes the object with a template
		/// </summary>
		public AliasNameModel(AliasNameModel template, DummyArgument dummy = null)
		:
			base(template)
		{
		}
		#endregion
	}
	#endif
	#endregion
}
