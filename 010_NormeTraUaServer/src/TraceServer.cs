using NormeTra.UaBase;
using NormeTra.UaServer;

namespace NormeTra.UaServer
{
    /// <summary>
    /// Trace class for the module NormeTra.Server.
    /// </summary>
	public class TraceServerModuleInfo : TraceModuleInfo
    {
        /// <summary>
        /// Initialize trace and set module name.
        /// </summary>
        public TraceServerModuleInfo()
        {
            // The name this trace module is reported under; must differ from the internal module's
            // name so their output can be told apart.
            Name = "NormeTra.Server";
        }
    }

    /// <summary>
    /// Trace class for the module NormeTra.Server.
    /// </summary>
    public class TraceServer : TraceBase<TraceServerModuleInfo>
    {
        /// <summary>
        /// Initialize trace.
        /// </summary>
        public TraceServer()
        {

        }
    }
}
