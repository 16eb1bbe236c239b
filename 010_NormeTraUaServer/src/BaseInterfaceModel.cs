using System.Collections.Concurrent;
using NormeTra.UaBase;

namespace NormeTra.UaServer
{
	#region BaseInterfaceModel Class
	#if (!OPCUA_EXCLUDE_BaseInterfaceModel)
	/// <summary>
	/// The base type of all interface types.
	/// </summary>
	[UaTypeDefinition(NodeId = 17602u, NamespaceUri = "http://opcfoundation.org/UA/")]
	public class BaseInterfaceModel : BaseObjectModel
	{
		#region Constructors
		/// <summary>
		/// Initializes the object
		/// </summary>
		public BaseInterfaceModel()
		:
			this(null)
		{
		}

		/// <summary>
		/// Initializes the object with a template
		/// </summary>
		public BaseInterfaceModel(BaseInterfaceModel template, DummyArgument dummy = null)
		:
			base(template)
		{
		}
		#endregion
	}
	#endif
	#endregion
}
