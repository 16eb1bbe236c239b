/*
 * Base object model for a DataSetReader's transport settings, exposed as an OPC UA type
 * definition. It holds no values of its own: ToDataType and Update are virtual, and here each
 * returns only the default value of its type.
 */
using NormeTra.UaServer;
using NormeTra.UaBase;

namespace NormeTra.UaServer
{
    /// <remarks />
    [UaTypeDefinition(NodeId = 15319u, NamespaceUri = Namespaces.OpcUa)]
    public class DataSetReaderTransportModel : BaseObjectModel
    {
        internal virtual DataSetReaderTransportDataType ToDataType() { return default; }

        internal virtual StatusCode Update(DataSetReaderTransportDataType transportSettings) { return default; }

        /// <remarks />
        public DataSetReaderTransportModel() : this(null)
        {
        }

        /// <remarks />
        public DataSetReaderTransportModel(DataSetReaderTransportModel template, DummyArgument dummy = null) : base(template, null)
        {
        }
    }
}
