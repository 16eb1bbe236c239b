using NormeTra.UaBase;
using NormeTra.UaServer;

namespace NormeTra.UaServer
{
    /// <summary>
    /// Trace class for the module NormeTra.ServerInternal.
    /// </summary>
	public class TraceServerInternalModuleInfo : TraceModuleInfo
    {
        /// <summary>
        /// Initialize trace and set module name.
        /// </summary>
        public TraceServerInternalModuleInfo()
        {
            // Kept apart from "NormeTra.Server" so internal tracing can be filtered on its own.
            Name = "NormeTra.ServerInternal";
        }
    }

    /// <summary>
    /// Trace class for the module NormeTra.ServerInternal.
    /// </summary>
    public class TraceServerInternal : TraceBase<TraceServerInternalModuleInfo>
    {
        /// <summary>
        /// Initialize trace.
        /// </summary>
        public TraceServerInternal()
        {

        }
    }
}
