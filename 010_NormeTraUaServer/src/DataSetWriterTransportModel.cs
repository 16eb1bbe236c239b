using NormeTra.UaServer;
using NormeTra.UaBase;

namespace NormeTra.UaServer
{
    /// <remarks />
    [UaTypeDefinition(NodeId = 15305u, NamespaceUri = Namespaces.OpcUa)]
    public class DataSetWriterTransportModel : BaseObjectModel
    {
        internal virtual DataSetWriterTransportDataType ToDataType() { return default; }

        internal virtual StatusCode Update(DataSetWriterTransportDataType transportSettings) { return default; }

        /// <remarks />
        public DataSetWriterTransportModel() : this(null)
        {
        }

        /// <remarks />
        public DataSetWriterTransportModel(DataSetWriterTransportModel template, DummyArgument dummy = null) : base(template, null)
        {
        }
    }
}
