/*
 * Describes a subscribed data set by its name and node id, and gives out a message sink for a set
 * of roles.
 */
using NormeTra.UaBase;
using NormeTra.UaServer;

namespace NormeTra.UaServer
{
    internal interface ISubscribedDataSet
    {
        string Name { get; }
        NodeId NodeId { get; }
        IDataSetMessageSink GetSink(NodeId[] roles);
    }
}
