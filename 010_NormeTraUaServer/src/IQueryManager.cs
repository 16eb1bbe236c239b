using NormeTra.UaBase;
using NormeTra.UaServer;

namespace NormeTra.UaServer
{
    /// <summary>
    /// BeginQuery returns a StatusCode right away, while results arrive through the callback
    /// together with callbackData. The releaseContinuationPoint flag lets a caller ask for the
    /// continuation point to be released.
    /// </summary>
    public interface IQueryManager
    {
        /// <summary>
        /// Begins the query.
        /// </summary>
        /// <param name="context">The context.</param>
        /// <param name="continuationPoint">The continuation point.</param>
        /// <param name="releaseContinuationPoint">if set to <c>true</c> [release continuation point].</param>
        /// <param name="callback">The callback.</param>
        /// <param name="callbackData">The callback data.</param>
        StatusCode BeginQuery(
            RequestContext context,
            QueryContinuationPoint continuationPoint,
            bool releaseContinuationPoint,
            QueryCompletedEventHandler callback,
            object callbackData);
    }
}
