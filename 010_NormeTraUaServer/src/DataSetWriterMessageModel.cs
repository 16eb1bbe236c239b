/*
 * Base object model for a DataSetWriter's message settings. DataSetWriterModel passes ToDataType
 * output to the writer group and stops an update when Update returns a bad status. Here both
 * virtual methods return only their type's default value.
 */
using NormeTra.UaServer;
using NormeTra.UaBase;

namespace NormeTra.UaServer
{
    /// <remarks />
    [UaTypeDefinition(NodeId = 21096u, NamespaceUri = Namespaces.OpcUa)]
    public class DataSetWriterMessageModel : BaseObjectModel
    {
        internal virtual DataSetWriterMessageDataType ToDataType() { return default; }

        internal virtual StatusCode Update(DataSetWriterMessageDataType messageSettings) { return default; }

        /// <remarks />
        public DataSetWriterMessageModel() : this(null)
        {
        }

        /// <remarks />
        public DataSetWriterMessageModel(DataSetWriterMessageModel template, DummyArgument dummy = null) : base(template, null)
        {
        }
    }
}
