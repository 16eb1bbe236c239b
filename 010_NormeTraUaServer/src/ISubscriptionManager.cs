using NormeTra.UaBase;
using NormeTra.UaServer;

namespace NormeTra.UaServer
{
    /// <summary>
    /// Subscription lifecycle notifications. Handlers see each subscription when it is created and
    /// again when it is deleted.
    /// </summary>
    public interface ISubscriptionManager
    {
        /// <summary>
        /// Occurs when a new subscription is created.
        /// </summary>
        event SubscriptionEventHandler SubscriptionCreated;

        /// <summary>
        /// Occurs when an subscription is deleted.
        /// </summary>
        event SubscriptionEventHandler SubscriptionDeleted;
    }
}
