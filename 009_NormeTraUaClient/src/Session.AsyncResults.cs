using System;

namespace NormeTra.UaClient
{
    public partial class Session
    {
        #region SessionAsyncResult class

        /// <summary>
        /// Stores a SessionAsyncResult object.
        /// </summary>
        protected class SessionAsyncResult : UaBase.AsyncResultBase
        {
            /// <summary>
            /// Constructor of <see cref="SessionAsyncResult" />.
            /// </summary>
            public SessionAsyncResult(AsyncCallback  callback, object userData, int timeout)
            : base(callback, userData, timeout)
            {
            }

            /// <summary>
            /// SessionClient object.
            /// </summary>
            public UaBase.SessionClient Session { get; set; }

            /// <summary>
            /// RequestSettings object.
            /// </summary>
            public RequestSettings RequestSettings { get; set; }
        }
        #endregion

        #region ConnectAsyncResult Definition
        /// <summary>
        /// Stores an async result for an connect operation.
        /// </summary>
        private partial class ConnectAsyncResult : SessionAsyncResult
        {
            /// <summary>
            /// Constructor of <see cref="ConnectAsyncResult" />.
            /// </summary>
            public ConnectAsyncResult(AsyncCallback callback, object userData, int timeout)
            : base(callback, userData, timeout)
            {
            }

            /// <summary>
            /// Keeps track of the connect counter.
            /// </summary>
            public int ConnectCounter { get; set; }

            /// <summary>
            /// A URL of the endpoint to use.
            /// </summary>
            public Uri EndpointUrl { get; set; }

            /// <summary>
            /// EndpointDescription to UA Endpoint.
            /// </summary>
            public UaBase.EndpointDescription Endpoint { get; set; }

            /// <summary>
            /// EndpointDescription to the Endpoint stored in SessionClient object.
            /// </summary>
            public UaBase.EndpointDescription SelectedEndpoint { get; set; }

            /// <summary>
            /// Database of available endpoints.
            /// </summary>
            public UaBase.EndpointDescriptionCollection Endpoints { get; set; }

            /// <summary>
            /// The server uri used to select the endpoint.
            /// </summary>
            public string ServerUri { get; set; }

            /// <summary>
            /// Indicates whether security should be used.
            /// </summary>
            public bool UseSecurity { get; set; }

            /// <summary>
            /// Contains the requested transport profile URI.
            /// </summary>
            public string TransportProfileUri { get; set; }

            /// <summary>
            /// Indicates whether we have to retry inital connect. Going shutdown or activated does not allow reconnect.
            /// </summary>
            public bool RetryInitialConnect { get; set; }

            /// <summary>
            /// DiscoveryClient object needed for GetEndpoints method.
            /// </summary>
            public UaBase.DiscoveryClient Discovery { get; set; }

            /// <summary>
            /// Saves the client nonce generated when Creating Session for Activate Session.
            /// </summary>
            public byte[] ClientNonce { get; set; }

            /// <summary>
            /// Session ID generated in CreateSession.
            /// </summary>
            public UaBase.NodeId SessionId { get; set; }

            /// <summary>
            /// Authentication Token generated in CreateSession.
            /// </summary>
            public UaBase.NodeId AuthenticationToken { get; set; }

            /// <summary>
            /// RevisedSessionTimeout generated in CreateSession.
            /// </summary>
            public double RevisedSessionTimeout { get; set; }
        };
        #endregion
    }
}
