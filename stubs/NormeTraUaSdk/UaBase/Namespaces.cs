// Stand-in for the OPC UA SDK base's namespace URI constants (NormeTra.UaBase.Namespaces).
namespace NormeTra.UaBase
{
    public static class Namespaces
    {
        public const string OpcUa = "http://opcfoundation.org/UA/";
        public const string Opc_Ua = OpcUa;
        public const string OpcUaXsd = "http://opcfoundation.org/UA/2008/02/Types.xsd";
    }
}
