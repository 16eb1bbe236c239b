namespace NormeTra.UaServer
{
    #region Using Directives
    using System;

    using NormeTra.UaBase;
    #endregion

    /// <summary>
    /// The arguments sent when the server state changed.
    /// </summary>
    public class ServerStateChangedEventArgs : EventArgs
    {
        #region Constructors
        /// <summary>
        /// Both values are set only here. The private setters keep them fixed for every handler of
        /// the event.
        /// </summary>
        public ServerStateChangedEventArgs(ServerManager server, ServerState state)
        {
            Server = server;
            State = state;
        }
        #endregion

        #region Public Properties
        /// <summary>
        /// The server.
        /// </summary>
        public ServerManager Server { get; private set; }

        /// <summary>
        /// The new server state.
        /// </summary>
        public ServerState State { get; private set; }
        #endregion
    }
}
