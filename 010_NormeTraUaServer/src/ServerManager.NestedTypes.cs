namespace NormeTra.UaServer
{
    #region Using Directives
    using System;
    using System.Collections;
    using System.Collections.Generic;
    using System.Linq;
    using System.Threading;
    using System.Threading.Tasks;

    using NormeTra.UaBase;
    #endregion

    public partial class ServerManager : SessionServerBase, IServerMethods, IServerConfigurationMethods, Model.ITraceObjectMethods
    {
        #region Nested Structures

        /// <summary>
        /// The arguments sent with the ModifyEventMonitoredItem event.
        /// </summary>
        public class ModifyEventMonitoredItemEventArgs : EventArgs
        {
            #region Public Properties

            /// <summary>
            /// Node id of the monitored item.
            /// </summary>
            public NodeId NodeId => ItemHandle.NodeId;

            /// <summary>
            /// The unique id of the monitored item.
            /// </summary>
            public uint MonitoredItemId => ItemHandle.MonitoredItemId;

            /// <summary>
            /// Interface of the monitored item.
            /// </summary>
            public MonitoredItemOperationHandle ItemHandle { get; set; }

            /// <summary>
            /// The modify request of the monitored item.
            /// </summary>
            public MonitoredItemModifyRequest Request { get; set; }

            /// <summary>
            /// The result of the modify operation.
            /// </summary>
            public EventMonitoringResult Result { get; set; }

            #endregion
        }

        /// <summary>
        /// The SetMonitoringMode async request data
        /// </summary>
        private class SetMonitoringModeAsyncRequestData : AsyncRequestData
        {
            #region Public Properties
            /// <summary>
            /// The Request of the monitoring mode change
            /// </summary>
            public SetMonitoringModeRequest Request { get; set; }

            /// <summary>
            /// The subscription
            /// </summary>
            public Subscription Subscription { get; set; }

            /// <summary>
            /// The list of results
            /// </summary>
            public StatusCodeCollection Results { get; set; }

            /// <summary>
            /// The list of diagnostic infos
            /// </summary>
            public DiagnosticInfoCollection DiagnosticInfos { get; set; }
            #endregion
        }

        /// <summary>
        /// The arguments sent with the SetEventMonitoringMode event.
        /// </summary>
        public class SetEventMonitoringModeEventArgs : EventArgs
        {
            #region Public Properties

            /// <summary>
            /// Node id of the monitored item.
            /// </summary>
            public NodeId NodeId => ItemHandle.NodeId;

            /// <summary>
            /// The unique id of the monitored item.
            /// </summary>
            public uint MonitoredItemId => ItemHandle.MonitoredItemId;

            /// <summary>
            /// Interface of the monitored item.
            /// </summary>
            public MonitoredItemOperationHandle ItemHandle { get; set; }

            /// <summary>
            /// The result of the operation.
            /// </summary>
            public StatusCode StatusCode { get; set; }
            #endregion
        }

        /// <summary>
        /// The DeleteMonitoredItems async request data
        /// </summary>
        private class DeleteMonitoredItemsAsyncRequestData : AsyncRequestData
        {
            #region Public Properties
            /// <summary>
            /// The Request of the monitored items deletion
            /// </summary>
            public DeleteMonitoredItemsRequest Request { get; set; }

            /// <summary>
            /// The subscription
            /// </summary>
            public Subscription Subscription { get; set; }

            /// <summary>
            /// The list of results
            /// </summary>
            public StatusCodeCollection Results { get; set; }

            /// <summary>
            /// The list of diagnostic infos
            /// </summary>
            public DiagnosticInfoCollection DiagnosticInfos { get; set; }
            #endregion
        }

        /// <summary>
        /// The arguments sent with the DeleteEventMonitoredItem event.
        /// </summary>
        public class DeleteEventMonitoredItemEventArgs : EventArgs
        {
            #region Public Properties

            /// <summary>
            /// Node id of the monitored item.
            /// </summary>
            public NodeId NodeId => ItemHandle.NodeId;

            /// <summary>
            /// The unique id of the monitored item.
            /// </summary>
            public uint MonitoredItemId => ItemHandle.MonitoredItemId;

            /// <summary>
            /// Interface of the monitored item.
            /// </summary>
            public MonitoredItemOperationHandle ItemHandle { get; set; }

            /// <summary>
            /// The result of the delete operation.
            /// </summary>
            public StatusCode StatusCode { get; set; }
            #endregion
        }

        /// <summary>
        /// The Query async request data
        /// </summary>
        private class QueryAsyncRequestData : AsyncRequestData
        {
        }

        /// <summary>
        /// The data of a requested server state change
        /// </summary>
        private class RequestServerStateChangeData
        {
            #region Public Fields
            /// <summary>
            /// Whether the server restarts.
            /// </summary>
            public bool Restart;

            /// <summary>
            /// The requested server state.
            /// </summary>
            public ServerState State;

            /// <summary>
            /// The estimated time the server returns.
            /// </summary>
            public DateTime EstimatedReturnTime;
            #endregion
        }

        /// <summary>
        /// Provides key credentials from the key credential configuration folder.
        /// </summary>
        private class KeyCredentialProviderAdapter : IKeyCredentialProvider
        {
            #region Private Fields
            /// <summary>
            /// Read or written only inside callbacks run through m_synchronizationContext, so every
            /// access to the folder happens on that context.
            /// </summary>
            private readonly KeyCredentialConfigurationFolderModel m_folder;
            private readonly SynchronizationContextPoster m_synchronizationContext;
            #endregion

            #region Constructors
            public KeyCredentialProviderAdapter(KeyCredentialConfigurationFolderModel folder, SynchronizationContext synchronizationContext)
            {
                m_folder = folder;
                m_synchronizationContext = new SynchronizationContextPoster(synchronizationContext);
            }
            #endregion

            #region Public Methods
            /// <summary>
            /// Returns the first credential whose ResourceUri equals resourceUri exactly. A null or
            /// empty profileUri or endpointUrl adds no filter. Returns null when nothing matches;
            /// only a null resourceUri throws.
            /// </summary>
            public async Task<KeyCredential> RequestKeyCredentialAsync(string resourceUri, string profileUri, string endpointUrl, CancellationToken cancellationToken)
            {
                if (resourceUri == null)
                {
                    throw new ArgumentNullException(nameof(resourceUri));
                }

                // The whole lookup runs on the synchronization context, including the deferred
                // LINQ enumeration started by FirstOrDefault.
                return await m_synchronizationContext.RunAsync<KeyCredential>(async () =>
                {
                    IEnumerable<KeyCredentialConfigurationModel> candidates = m_folder.Where(k => k.ResourceUri == resourceUri);

                    if (!String.IsNullOrEmpty(profileUri))
                    {
                        candidates = candidates.Where(k => k.ProfileUri == profileUri);
                    }

                    if (!String.IsNullOrEmpty(endpointUrl))
                    {
                        if (Uri.TryCreate(endpointUrl, UriKind.Absolute, out var uri))
                        {
                            // endpointUrl parsed as an absolute URI, so entries are compared as
                            // parsed Uri objects. An entry with null or empty EndpointUrls matches
                            // any endpoint.
                            candidates = candidates.Where(k =>
                            {
                                var endpointUrls = k.EndpointUrls;
                                return endpointUrls == null || endpointUrls.Length == 0 || endpointUrls.Any(e => CompareUrl(e, uri));
                            });
                        }
                        else
                        {
                            // endpointUrl is not an absolute URI, so this falls back to an exact,
                            // case-sensitive string comparison.
                            candidates = candidates.Where(k =>
                            {
                                var endpointUrls = k.EndpointUrls;
                                return endpointUrls == null || endpointUrls.Length == 0 || endpointUrls.Contains(endpointUrl);
                            });
                        }

                        // The sort is stable and false orders before true. Entries that list
                        // endpoints come before entries with null or empty EndpointUrls, and folder
                        // order is kept within each group. Example: folder [A (null), B (lists the
                        // URL)] yields B.
                        candidates = candidates.OrderBy(k => k.EndpointUrls == null || k.EndpointUrls.Length == 0);
                    }

                    // Without an endpointUrl nothing is reordered, so the first match in folder
                    // order wins.
                    var match = candidates.FirstOrDefault();
                    if (match != null)
                    {
                        return await match.ToKeyCredentialAsync(cancellationToken).ConfigureAwait(false);
                    }

                    return null;
                }).ConfigureAwait(false);
            }

            /// <summary>
            /// Fire-and-forget: returns before the status is stored. An id not found in the folder
            /// is ignored.
            /// </summary>
            public void ReportServiceStatus(Guid id, string endpointUrl, StatusCode state)
            {
                m_synchronizationContext.Post(() =>
                {
                    var model = m_folder.FirstOrDefault(k => k.Id == id);
                    if (model != null)
                    {
                        model.ServiceStatus = state;
                    }
                });
            }
            #endregion

            #region Private Methods
            /// <summary>
            /// False when url is not an absolute URI, so a malformed configured URL never matches
            /// instead of throwing.
            /// </summary>
            private static bool CompareUrl(string url, Uri uri)
            {
                return Uri.TryCreate(url, UriKind.Absolute, out var other) && other.Equals(uri);
            }
            #endregion
        }
        #endregion
    }
}
