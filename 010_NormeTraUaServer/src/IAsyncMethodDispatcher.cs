namespace NormeTra.UaServer;

/// <summary>
/// Provides an interface for the ModelChangeDispatcher
/// </summary>
public interface IAsyncMethodDispatcher
{
    /// <summary>
    /// Invoked when an client calls a method offset.
    /// </summary>
    /// <param name="context">The context.</param>
    /// <param name="objectId">The object id.</param>
    /// <param name="methodId">The method id.</param>
    /// <returns></returns>
    CallAsyncMethodEventHandler GetAsyncMethodDispatcher(
        RequestContext context,
        NodeId objectId,
        NodeId methodId);
}
