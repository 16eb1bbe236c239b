namespace NormeTra.UaServer
{
    using NormeTra.UaBase;

	/// <summary>
	/// Used to specify how to create a type dictionary from a data dictionary.
	/// </summary>
	public class CreateTypeDictionarySettings
	{
		/// <summary>
		/// The schema namespace.
		/// </summary>
		public string NamespaceUriForSchema;

		/// <summary>
		/// The namespace used to qualify the node ids for the dictionary Node.
		/// </summary>
		public string NamespaceUriForNodes;

		/// <summary>
		/// The browse name to use for the dictionary Node.
		/// </summary>
		public QualifiedName BrowseName;

		/// <summary>
		/// The node id to use for the XML dictionary.
		/// </summary>
		public NodeId XmlDictionaryNodeId;

		/// <summary>
		/// The node id to use for the binary dictionary.
		/// </summary>
		public NodeId BinaryDictionaryNodeId;
	}
}
