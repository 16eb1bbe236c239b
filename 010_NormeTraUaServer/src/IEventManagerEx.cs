namespace NormeTra.UaServer;

/// <summary>
/// An extended event manager with support for notifying manager about new or removed notifiers.
/// </summary>
public interface IEventManagerEx : IEventManager
{
    /// <summary>
    /// Add a combination of notifier and event manager to this manager.
    /// </summary>
    /// <param name="notifierId">The node id of the notifier to add.</param>
    /// <param name="manager">The manager for handling events from the notifier.</param>
    void AddNotifier(NodeId notifierId, IEventManager manager);

    /// <summary>
    /// Remove a combination of notifier and event manager to this manager.
    /// </summary>
    /// <param name="notifierId">The node id of the notifier to remove.</param>
    /// <param name="manager">The manager for handling events from the notifier.</param>
    void RemoveNotifier(NodeId notifierId, IEventManager manager);

    /// <summary>
    /// Report an event.
    /// </summary>
    /// <param name="notifierId">The notifier to report the event for.</param>
    /// <param name="e">the event to report.</param>
    void ReportEvent(NodeId notifierId, GenericEvent e);
}
