/*
 * Keeps a connected session under watch and builds the credentials and signatures sent when the
 * session is activated. While the session is Connected, each timer tick in OnWatchdogCycle issues
 * one asynchronous read of the server status variables. OnWatchdogReadComplete counts failed
 * reads: the first one raises a warning, and later ones start a reconnect or disconnect the
 * session. When the server announces a shutdown, it arms a one-shot timer whose handler,
 * OnServerShutDownTimer, starts a reconnect. The pending-read flag, the failure count, the state
 * and the timers are shared by these callbacks and are read or changed under m_lock.
 * GetUserIdentityToken picks a token policy from the endpoint, encrypts or signs the token against
 * the server certificate and nonce, and sends any plaintext case through
 * CheckAllowInsecureCredentials.
 */
#region Using Directives

using System;
using System.Collections.Generic;
using System.Threading;
using System.Text;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using NormeTra.UaBase;

#endregion


namespace NormeTra.UaClient
{
    /// <summary>
    /// Manages a UA session changes state client connection and a server.
    /// </summary>
    public partial class Session : IDisposable, IMapperContext
    {
        #region Private Methods

        /// <summary>
        /// Handles the watchdog process cycle.
        /// The watchdog should only be enabled if an explicit information which
        /// tells the client that the server is still running is missing.
        /// </summary>
        /// <param name="data">The data.</param>
        private void OnWatchdogCycle(object data)
        {
            if (TraceBase<TraceClientModuleInfo>.IncludeProgramFlow) { TraceBase<TraceClientModuleInfo>.ProgramFlow("=> Session.OnWatchdogCycle(SessionId={0})", new object[] { m_sessionId }); }
            try
            {
                // These locals hold a snapshot of the shared fields, taken under the lock. The
                // rest of the method then works from the snapshot, so the lock is not held across
                // the read request or while events are raised.
                bool forceReconnect = false;
                bool watchdogReadPending = false;
                int watchdogsFailedCount = 0;
                Session.State state = Session.State.Disconnected;
                lock (m_lock)
                {
                    // The timer's state object is compared with the current m_connectCounter. A
                    // tick that carries a different counter value is dropped without touching the
                    // session.
                    if (!m_connectCounter.Equals(data))
                    {
                        return;
                    }
                    // A null timer means the watchdog has been stopped, either by the shutdown
                    // handling in OnWatchdogReadComplete or by OnServerShutDownTimer. Ticks that
                    // are already queued then end here.
                    if (m_watchdogTimer == null)
                    {
                        if (TraceBase<TraceClientModuleInfo>.IncludeInfo) { TraceBase<TraceClientModuleInfo>.Info("WatchdogTimer disposed."); }
                        return;
                    }
                    watchdogReadPending = m_watchdogReadPending;
                    watchdogsFailedCount = m_watchdogsFailedCount;
                    state = m_state;
                }
                // A read is only issued in the Connected state. Every other state that is not
                // Disconnected falls through without issuing a read and without reconnecting.
                if (state == Session.State.Disconnected) { return; }
                if (state == Session.State.Connected)
                {
                    // At most one watchdog read is in flight at a time. If the previous read has
                    // not completed by the next tick, this tick only logs and does nothing else.
                    if (watchdogReadPending)
                    {
                        if (TraceBase<TraceClientModuleInfo>.IncludeInfo) { TraceBase<TraceClientModuleInfo>.Info("WatchdogRead pending."); }
                    }
                    else
                    {
                        // The order of these four nodes fixes the indexes that
                        // OnWatchdogReadComplete uses: 0 is CurrentTime, 1 is State, 2 is
                        // SecondsTillShutdown and 3 is ShutdownReason. Only indexes 1 to 3 are
                        // read back.
                        ReadValueIdCollection nodesToRead = new ReadValueIdCollection();
                        nodesToRead.Add(new ReadValueId() { NodeId = VariableIds.Server_ServerStatus_CurrentTime, AttributeId = Attributes.Value });
                        nodesToRead.Add(new ReadValueId() { NodeId = VariableIds.Server_ServerStatus_State, AttributeId = Attributes.Value });
                        nodesToRead.Add(new ReadValueId() { NodeId = VariableIds.Server_ServerStatus_SecondsTillShutdown, AttributeId = Attributes.Value });
                        nodesToRead.Add(new ReadValueId() { NodeId = VariableIds.Server_ServerStatus_ShutdownReason, AttributeId = Attributes.Value });
                        try
                        {
                            RequestSettings requestSettings = new RequestSettings();
                            // The read uses WatchdogTimeout as its own operation timeout, so a
                            // server that does not answer shows up as a failed read rather than a
                            // hang. Diagnostics are switched off to keep the request small.
                            requestSettings.OperationTimeout = (int)WatchdogTimeout;
                            requestSettings.DiagnosticsMasks = 0;
                            lock (m_lock)
                            {
                                // The flag is set before BeginRead so that a tick arriving during
                                // the call already sees a read as pending. OnWatchdogReadComplete
                                // clears the flag under the same lock.
                                m_watchdogReadPending = true;
                            }
                            // m_session is passed as the async state. The completion handler
                            // compares it with the current m_session and ignores results that
                            // belong to a different session object.
                            BeginRead(nodesToRead, 0, TimestampsToReturn.Neither, requestSettings, OnWatchdogReadComplete, m_session);
                        }
                        catch (ApplicationLicenseException e)
                        {
                            // A license failure disconnects the session whether or not
                            // AutomaticReconnect is set, and it reports the status code as
                            // BadSessionClosed.
                            RaiseConnectionStatusUpdateEvent(ServerConnectionStatus.LicenseExpired, new StatusCode(StatusCodes.BadSessionClosed, e.Message));
                            TraceBase<TraceClientModuleInfo>.Info("CONNECTION STATUS CHANGED: LicenseExpired (OnWatchdogCycle)");
                            ChangeSessionState(Session.State.Disconnected);
                            return;
                        }
                        catch (Exception ex)
                        {
                            // Here a read that cannot even be started counts as a connection error
                            // straight away. It does not go through the first-failure warning used
                            // in OnWatchdogReadComplete.
                            if (AutomaticReconnect)
                            {
                                RaiseConnectionStatusUpdateEvent(ServerConnectionStatus.ConnectionErrorClientReconnect, new StatusCode(ex));
                                TraceBase<TraceClientModuleInfo>.Info("CONNECTION STATUS CHANGED: ConnectionErrorClientReconnect (OnWatchdogCycle) " + ex.Message);
                                forceReconnect = true;
                            }
                            else
                            {
                                RaiseConnectionStatusUpdateEvent(ServerConnectionStatus.Disconnected, new StatusCode(StatusCodes.BadSessionClosed, ex.Message));
                                TraceBase<TraceClientModuleInfo>.Info("CONNECTION STATUS CHANGED: Disconnected (OnWatchdogCycle), WatchdogRead failed");
                                ChangeSessionState(Session.State.Disconnected);
                                // Without automatic reconnect, the subscriptions are cleaned up
                                // with the Delete policy once the session state has been set to
                                // Disconnected.
                                ChangeSubscriptionStatusAfterDisconnect(SubscriptionCleanupPolicy.Delete);
                            }
                        }
                    }
                }
                // The reconnect starts outside the lock and after the status event has been
                // raised. It is skipped if the session became Disconnected in the meantime.
                if (forceReconnect && m_state != Session.State.Disconnected)
                {
                    BeginReconnectCycle(null, true, true);
                }
            }
            catch (Exception ex)
            {
                // Any other failure in the cycle is only traced. It never propagates out of the
                // timer callback.
                TraceBase<TraceClientModuleInfo>.Error(ex, "Unexpected error during watchdog cycle.");
            }
            finally
            {
                if (TraceBase<TraceClientModuleInfo>.IncludeProgramFlow) { TraceBase<TraceClientModuleInfo>.ProgramFlow("<= Session.OnWatchdogCycle"); }
            }
        }

        /// <summary>
        /// Handles the callback for the completion of the WatchdogRead operation.
        /// </summary>
        /// <param name="result">The result.</param>
        private void OnWatchdogReadComplete(IAsyncResult result)
        {
            if (TraceBase<TraceClientModuleInfo>.IncludeProgramFlow) { TraceBase<TraceClientModuleInfo>.ProgramFlow("=> Session.OnWatchdogReadComplete(SessionId={0})", new object[] { m_sessionId }); }
            try
            {
                // forceReconnect collects the decision from the catch blocks below, so that the
                // reconnect is started at a single place once error handling has finished.
                bool forceReconnect = false;
                int watchdogsFailedCount = 0;
                List<DataValue> values = null;
                lock (m_lock)
                {
                    // The pending flag is cleared first, even for results that are stale or
                    // failed, so the next watchdog tick may issue a new read. The failure count is
                    // captured in the same locked step.
                    m_watchdogReadPending = false;
                    watchdogsFailedCount = m_watchdogsFailedCount;
                }
                // A result whose async state is not the current session object comes from a read
                // issued on an earlier session object. It is dropped without changing the failure
                // count or raising any event.
                if ((object)m_session != result.AsyncState) { return; }
                try
                {
                    values = EndRead(result);
                    // A successful read after one or more failures resets the count to 0 and
                    // reports Connected again. A success with no earlier failure raises no event.
                    if (watchdogsFailedCount > 0)
                    {
                        lock (m_lock)
                        {
                            m_watchdogsFailedCount = 0;
                        }
                        RaiseConnectionStatusUpdateEvent(ServerConnectionStatus.Connected, new StatusCode(StatusCodes.Good));
                        TraceBase<TraceClientModuleInfo>.Info("CONNECTION STATUS CHANGED: Connected (OnWatchdogReadComplete)");
                    }
                }
                catch (StatusException statusException)
                {
                    lock (m_lock)
                    {
                        // Failures that arrive while the session is being shut down, or after it
                        // has been shut down, are ignored. No count or event is produced for them.
                        if (m_state == Session.State.Disposed || m_state == Session.State.Disconnected || m_state == Session.State.Disconnecting) { return; }
                    }
                    if ((object)m_session == result.AsyncState || m_session == null)
                    {
                        lock (m_lock)
                        {
                            // The shared count is incremented, but the branches below decide from
                            // the snapshot taken earlier. For example, the first failure sees a
                            // snapshot of 0 and only warns, and the second failure sees 1 and
                            // escalates.
                            m_watchdogsFailedCount++;
                        }
                        if (watchdogsFailedCount == 0)
                        {
                            // While the last known server state is Shutdown, watchdog failures
                            // raise no warning, because the shutdown has already been reported
                            // with its own status.
                            if (m_lastServerState != ServerState.Shutdown)
                            {
                                RaiseConnectionStatusUpdateEvent(ServerConnectionStatus.ConnectionWarningWatchdogTimeout, statusException.StatusCode);
                                TraceBase<TraceClientModuleInfo>.Info("CONNECTION STATUS CHANGED: ConnectionWarningWatchdogTimeout (StatusCode {0}) (OnWatchdogReadComplete)", statusException.StatusCode);
                            }
                            return;
                        }
                        else if (AutomaticReconnect)
                        {
                            if (m_lastServerState != ServerState.Shutdown)
                            {
                                RaiseConnectionStatusUpdateEvent(ServerConnectionStatus.ConnectionErrorClientReconnect, statusException.StatusCode);
                                TraceBase<TraceClientModuleInfo>.Info("CONNECTION STATUS CHANGED: ConnectionErrorClientReconnect (StatusCode {0}) (OnWatchdogReadComplete)", statusException.StatusCode);
                            }
                            // The reconnect flag is set even when the status event is suppressed
                            // because of a server shutdown. The reconnect itself is started after
                            // the catch blocks.
                            forceReconnect = true;
                        }
                        else
                        {
                            RaiseConnectionStatusUpdateEvent(ServerConnectionStatus.Disconnected, statusException.StatusCode);
                            TraceBase<TraceClientModuleInfo>.Info("CONNECTION STATUS CHANGED: Disconnected (OnWatchdogCycle), WatchdogRead failed with StatusCode {0}", statusException.StatusCode);
                            // Without automatic reconnect, a repeated status failure ends the
                            // session: the state becomes Disconnected and its subscriptions are
                            // deleted.
                            ChangeSessionState(Session.State.Disconnected);
                            ChangeSubscriptionStatusAfterDisconnect(SubscriptionCleanupPolicy.Delete);
                            return;
                        }
                    }
                }
                catch (Exception ex)
                {
                    // This block handles every exception that is not a StatusException, including
                    // timeouts from EndRead. Unlike the block above, it does not check whether the
                    // session is disconnecting.
                    if ((object)m_session == result.AsyncState || m_session == null)
                    {
                        lock (m_lock)
                        {
                            m_watchdogsFailedCount++;
                        }
                        // Only a TimeoutException gets the warn-first treatment. Any other
                        // exception type escalates at once to a reconnect, or to a disconnect,
                        // regardless of the failure count.
                        if (ex is TimeoutException)
                        {
                            if (watchdogsFailedCount == 0)
                            {
                                if (m_lastServerState != ServerState.Shutdown)
                                {
                                    // A first timeout is reported with a Good status code, because
                                    // no server status code exists for it.
                                    RaiseConnectionStatusUpdateEvent(ServerConnectionStatus.ConnectionWarningWatchdogTimeout, new StatusCode(StatusCodes.Good));
                                    TraceBase<TraceClientModuleInfo>.Info("CONNECTION STATUS CHANGED: ConnectionWarningWatchdogTimeout (OnWatchdogReadComplete)");
                                }
                                return;
                            }
                            else if (AutomaticReconnect)
                            {
                                if (m_lastServerState != ServerState.Shutdown)
                                {
                                    RaiseConnectionStatusUpdateEvent(ServerConnectionStatus.ConnectionErrorClientReconnect, new StatusCode(StatusCodes.Good));
                                    TraceBase<TraceClientModuleInfo>.Info("CONNECTION STATUS CHANGED: ConnectionErrorClientReconnect (OnWatchdogReadComplete)");
                                }
                                forceReconnect = true;
                            }
                            else
                            {
                                // With automatic reconnect switched off, a second or later timeout
                                // disconnects the session and reports BadTimeout.
                                RaiseConnectionStatusUpdateEvent(ServerConnectionStatus.Disconnected, new StatusCode(StatusCodes.BadTimeout));
                                TraceBase<TraceClientModuleInfo>.Info("CONNECTION STATUS CHANGED: Disconnected (OnWatchdogCycle), WatchdogRead timed out");
                                ChangeSessionState(Session.State.Disconnected);
                                ChangeSubscriptionStatusAfterDisconnect(SubscriptionCleanupPolicy.Delete);
                                return;
                            }
                        }
                        else if (AutomaticReconnect)
                        {
                            // A non-timeout exception also reports a Good status code when it
                            // triggers a reconnect.
                            RaiseConnectionStatusUpdateEvent(ServerConnectionStatus.ConnectionErrorClientReconnect, new StatusCode(StatusCodes.Good));
                            TraceBase<TraceClientModuleInfo>.Info("CONNECTION STATUS CHANGED: ConnectionErrorClientReconnect (OnWatchdogCycle)");
                            forceReconnect = true;
                        }
                        else
                        {
                            // Without automatic reconnect, a non-timeout exception disconnects the
                            // session and reports BadTimeout, not the exception's own status.
                            RaiseConnectionStatusUpdateEvent(ServerConnectionStatus.Disconnected, new StatusCode(StatusCodes.BadTimeout));
                            TraceBase<TraceClientModuleInfo>.Info("CONNECTION STATUS CHANGED: Disconnected (OnWatchdogCycle), WatchdogRead failed with message " + ex.Message);
                            ChangeSessionState(Session.State.Disconnected);
                            ChangeSubscriptionStatusAfterDisconnect(SubscriptionCleanupPolicy.Delete);
                            return;
                        }
                    }
                }
                if (forceReconnect)
                {
                    // A reconnect is only started when the session is still live and no reconnect
                    // timer is running. This keeps repeated watchdog failures from starting
                    // overlapping reconnect cycles.
                    if (m_state != Session.State.Disconnected && m_state != Session.State.Disposed && m_reconnectTimer == null)
                    {
                        BeginReconnectCycle(null, true, true);
                    }
                }
                else
                {
                    lock (m_lock)
                    {
                        // This branch runs only when EndRead succeeded, so values holds the four
                        // results in request order. A State value that cannot be read as an int
                        // becomes -1 before the cast to ServerState.
                        ServerState state = (ServerState)values[1].GetValue<int>(-1);
                        UInt32 secondsTillShutdown = values[2].GetValue<UInt32>(0);
                        LocalizedText shutdownReason = values[3].GetValue<LocalizedText>(null);
                        // Events are raised only when the server state changes. A state that is
                        // reported unchanged again is silent, while a return to any other state
                        // re-arms the shutdown reporting.
                        if (m_lastServerState != state)
                        {
                            if (state == ServerState.Shutdown)
                            {
                                // A nonzero countdown is reported as a shutdown in progress,
                                // together with its reason and the number of seconds. A countdown
                                // of 0 is reported as a server that has already halted.
                                if (secondsTillShutdown != 0)
                                {
                                    RaiseConnectionStatusUpdateEvent(ServerConnectionStatus.ServerShutdownInProgress, new StatusCode(StatusCodes.BadShutdown, "{0} ({1}s)", shutdownReason, secondsTillShutdown));
                                    TraceBase<TraceClientModuleInfo>.Info("CONNECTION STATUS CHANGED: ServerShutdownInProgress (OnWatchdogReadComplete)");
                                }
                                else
                                {
                                    RaiseConnectionStatusUpdateEvent(ServerConnectionStatus.ServerShutdown, new StatusCode(StatusCodes.BadServerHalted, "{0}", shutdownReason));
                                    TraceBase<TraceClientModuleInfo>.Info("CONNECTION STATUS CHANGED: ServerShutdown (OnWatchdogReadComplete)");
                                }
                            }
                            m_lastServerState = state;
                        }
                        // Only with automatic reconnect does a shutdown lead to scheduling. This
                        // check is made on every successful read, not only on a state change.
                        if (state == ServerState.Shutdown && AutomaticReconnect)
                        {
                            // If the shutdown is due before the next cycle, the watchdog is
                            // stopped so that it does not fail against a server that is going
                            // down. For example, 3 s × 1000 = 3000 is less than a cycle time of
                            // 5000, so the timer is stopped.
                            if ((secondsTillShutdown * 1000) < WatchdogCycleTime)
                            {
                                if (TraceBase<TraceClientModuleInfo>.IncludeInfo) { TraceBase<TraceClientModuleInfo>.Info("Stopping WatchDog timer (secondsTilShutdown {0} * 1000 < WatchdogCycleTime {1})", secondsTillShutdown, WatchdogCycleTime); }
                                m_watchdogTimer.Dispose();
                                m_watchdogTimer = null;
                            }
                            if (m_serverShutDownTimer == null)
                            {
                                if (TraceBase<TraceClientModuleInfo>.IncludeInfo) { TraceBase<TraceClientModuleInfo>.Info("Reconnecting in {0} seconds (SecondsTillShutdown {1})", secondsTillShutdown + 2, secondsTillShutdown); }
                                // This is a one-shot timer, and it is created once per shutdown.
                                // It fires 2 seconds after the announced shutdown: with 3 seconds
                                // left, the delay is 3 × 1000 + 2000 = 5000 ms.
                                m_serverShutDownTimer = new Timer(OnServerShutDownTimer, null, secondsTillShutdown * 1000 + 2000, Timeout.Infinite);
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // Errors are traced only for results that belong to the current session object.
                // Failures from a session that has been replaced are swallowed silently.
                if ((object)m_session == result.AsyncState)
                {
                    TraceBase<TraceClientModuleInfo>.Error(ex, "Unexpected error during Session.WatchdogRead.");
                }
            }
            finally
            {
                if (TraceBase<TraceClientModuleInfo>.IncludeProgramFlow) { TraceBase<TraceClientModuleInfo>.ProgramFlow("<= Session.OnWatchdogReadComplete"); }
            }
        }

        /// <summary>
        /// Processes the ServerShutDown timer.
        /// </summary>
        /// <param name="state">The state.</param>
        private void OnServerShutDownTimer(object state)
        {
            if (TraceBase<TraceClientModuleInfo>.IncludeProgramFlow) { TraceBase<TraceClientModuleInfo>.ProgramFlow("=> Session.OnServerShutDownTimer"); }
            try
            {
                // The whole handler runs under m_lock. The timers are cleared, and the reconnect
                // is started, without a watchdog tick being able to run in between.
                lock (m_lock)
                {
                    // The watchdog timer may already be null, because OnWatchdogReadComplete stops
                    // it when the shutdown is due before the next cycle.
                    if (m_watchdogTimer != null)
                    {
                        if (TraceBase<TraceClientModuleInfo>.IncludeInfo) { TraceBase<TraceClientModuleInfo>.Info("Disposing WatchdogTimer (OnServerShutDownTimer)"); }
                        m_watchdogTimer.Dispose();
                        m_watchdogTimer = null;
                    }
                    // The shutdown timer disposes itself and clears its field. A later Shutdown
                    // report can therefore arm a new shutdown timer.
                    m_serverShutDownTimer.Dispose();
                    m_serverShutDownTimer = null;
                    // A reconnect is started only if the session is still Connected. If the
                    // session was disconnected or disposed while the timer was waiting, nothing
                    // further happens.
                    if (m_state == State.Connected)
                    {
                        BeginReconnectCycle(null, true, true);
                    }
                }
            }
            finally
            {
                if (TraceBase<TraceClientModuleInfo>.IncludeProgramFlow) { TraceBase<TraceClientModuleInfo>.ProgramFlow("<= Session.OnServerShutDownTimer"); }
            }
        }

        /// <summary>
        /// Get Application Description.
        /// </summary>
        /// <returns></returns>
        private ApplicationDescription GetApplicationDescription()
        {
            // Describes the client by copying four fields from Application, with the application
            // name converted to a LocalizedText.
            ApplicationDescription applicationDescription = new ApplicationDescription()
            {
                ApplicationName = (LocalizedText)Application.ApplicationName,
                ApplicationUri = Application.ApplicationUri,
                ApplicationType = Application.ApplicationType,
                ProductUri = Application.ProductUri
            };
            return applicationDescription;
        }

        /// <summary>
        /// Get setting for security, operation.
        /// </summary>
        private EndpointConfiguration GetEndpointConfiguration(RequestSettings settings)
        {
            // Starts from a copy of the application's default endpoint configuration and overrides
            // only the channel lifetime and the operation timeout with the secure channel settings
            // of this session.
            EndpointConfiguration config = new EndpointConfiguration(Application.DefaultEndpointConfiguration);

            config.ChannelLifetime = SecureChannelLifetime;
            config.OperationTimeout = SecureChannelTimeout;
            return config;
        }

        #region Create a valid ClientSignature for ActivateSession
        /// <summary>
        /// Create a valid ClientSignature for ActivateSession.
        /// </summary>
        /// <param name="securityPolicyUri"></param>
        /// <param name="serverCertificate">The serverCertificate to create signature.</param>
        /// <param name="serverNonce">Server Nonce.</param>
        /// <returns>Signature .</returns>
        private SignatureData GetClientSignature(String securityPolicyUri, ICertificate serverCertificate, Byte[] serverNonce)
        {
            // A signature is only produced when both certificates are present. Otherwise an empty
            // SignatureData is returned, which is the result for connections that have no
            // certificates.
            if (Application.ApplicationCertificate != null && serverCertificate != null)
            {
                // create the client signature.
                byte[] dataToSign = SecurityUtils.Concat(serverCertificate.GetRawData(false), serverNonce);
                // The data signed is the server certificate's raw bytes followed by the server
                // nonce. The application certificate signs it under the given security policy.
                return SecurityUtils.Sign(Application.SecurityProvider, securityPolicyUri, Application.ApplicationCertificate, dataToSign);
            }
            else
            {
                return new SignatureData();
            }
        }
        #endregion

        /// <summary>
        /// Throws a StatusException with the given code and reason unless sending the credentials
        /// without protection is allowed. It returns normally when it is allowed.
        /// </summary>
        private void CheckAllowInsecureCredentials(
            String reason,
            String encryptionAlgorithm,
            byte[] serverNonce,
            StatusCode statusCode)
        {
            InsecureCredentialsEventHandler eventHandler = InsecureCredentials;
            // The AllowInsecureCredentials property is the first source of permission. If it is
            // true, the event is not raised at all and the method returns.
            Boolean allowInsecureCredentials = this.AllowInsecureCredentials;

            // When the property is false and a handler is subscribed, the handler decides through
            // e.AllowInsecureCredentials. When no handler is subscribed, the method throws.
            if (eventHandler != null && !this.AllowInsecureCredentials)
            {
                InsecureCredentialsEventArgs e = new InsecureCredentialsEventArgs();
                e.EncryptionAlgorithm = encryptionAlgorithm;
                e.ServerNonce = serverNonce;
                e.StatusCode = statusCode;

                try
                {
                    TraceBase<TraceClientModuleInfo>.ProgramFlow("Calling InsecureCredentials EventHandler");
                    // The handler is called through the local copy taken above, so the event
                    // cannot become null between the check and the call.
                    eventHandler(this, e);
                }
                catch (Exception exception)
                {
                    // An exception thrown by the handler is only traced. The decision then comes
                    // from whatever value e.AllowInsecureCredentials holds afterwards.
                    TraceBase<TraceClientModuleInfo>.Error(exception, "Unexpected error raising InsecureCredentials event.");
                }

                allowInsecureCredentials = e.AllowInsecureCredentials;
            }

            if (!allowInsecureCredentials)
            {
                // Only statusCode.Code is carried into the exception, and the reason text fills
                // the {0} placeholder in the message.
                throw new StatusException(
                    statusCode.Code,
                    "Cannot send user credentials over an insecure connection [{0}].",
                    reason
                );
            }
        }

        /// <summary>
        /// Returns true if any UserName token policy on the endpoint uses the None security policy,
        /// or gives no policy at all. It returns false if none does.
        /// </summary>
        private Boolean HasUserTokenWithUsernameAndPolicyNone(EndpointDescription endpoint)
        {
            foreach (UserTokenPolicy userTokenPolicy in endpoint.UserIdentityTokens)
            {
                if (userTokenPolicy.TokenType == UserTokenType.UserName)
                {
                    // An empty or null policy URI is treated the same as None here.
                    if (
                        userTokenPolicy.SecurityPolicyUri == SecurityPolicyUris.None ||
                        string.IsNullOrEmpty(userTokenPolicy.SecurityPolicyUri)
                    )
                    {
                        return true;
                    }
                }
            }

            return false;
        }

        /// <summary>
        /// Constructs a user identity token given its type and related information about the endpoint.
        /// </summary>
        /// <param name="identity">The identity.</param>
        /// <param name="endpoint">endpoints</param>
        /// <param name="serverCertificate"></param>
        /// <param name="serverNonce">server nonce</param>
        /// <param name="tokenSignature">token signature</param>
        /// <returns>User identity token.</returns>
        private UserIdentityToken GetUserIdentityToken(
            UserIdentity identity,
            EndpointDescription endpoint,
            ICertificate serverCertificate,
            byte[] serverNonce,
            out SignatureData tokenSignature)
        {
            // tokenSignature is assigned on every return path. This null is overwritten before any
            // token is returned.
            tokenSignature = null;
            UserTokenPolicy selectedUserTokenPolicy = null;
            if (endpoint != null && endpoint.UserIdentityTokens != null)
            {
                // Anonymous, Certificate and IssuedToken identities take the first matching policy
                // and stop. UserName keeps scanning so it can pick the strongest supported policy.
                foreach (UserTokenPolicy userTokenPolicy in endpoint.UserIdentityTokens)
                {
                    // A null identity is treated as anonymous and takes the endpoint's first
                    // Anonymous policy.
                    if (identity == null && userTokenPolicy.TokenType == UserTokenType.Anonymous)
                    {
                        selectedUserTokenPolicy = userTokenPolicy;
                        break;
                    }
                    if (identity != null && identity.IdentityType == UserIdentityType.Anonymous && userTokenPolicy.TokenType == UserTokenType.Anonymous)
                    {
                        selectedUserTokenPolicy = userTokenPolicy;
                        break;
                    }
                    else if (identity != null && identity.IdentityType == UserIdentityType.UserName && userTokenPolicy.TokenType == UserTokenType.UserName)
                    {
                        // A UserName policy is considered only if its security policy is usable
                        // with this server certificate. Among the usable ones, a later policy
                        // replaces the current choice when IndicatesSecurityProfileBetterSecurity
                        // rates it better.
                        if (IsSecurityPolicySupportedForUserNameToken(userTokenPolicy.SecurityPolicyUri, serverCertificate))
                        {
                            if (selectedUserTokenPolicy == null)
                            {
                                selectedUserTokenPolicy = userTokenPolicy;
                            }
                            else if (IndicatesSecurityProfileBetterSecurity(userTokenPolicy.SecurityPolicyUri, selectedUserTokenPolicy.SecurityPolicyUri))
                            {
                                selectedUserTokenPolicy = userTokenPolicy;
                            }
                        }
                    }
                    else if (identity != null && identity.IdentityType == UserIdentityType.Certificate && userTokenPolicy.TokenType == UserTokenType.Certificate)
                    {
                        selectedUserTokenPolicy = userTokenPolicy;
                        break;
                    }
                    else if (identity != null && identity.IdentityType == UserIdentityType.XmlToken && userTokenPolicy.TokenType == UserTokenType.IssuedToken && identity.XmlTokenType == userTokenPolicy.IssuedTokenType)
                    {
                        selectedUserTokenPolicy = userTokenPolicy;
                        break;
                    }
                }
            }

            if (selectedUserTokenPolicy != null)
            {
                TraceBase<TraceClientModuleInfo>.Info("GetUserIdentityToken: TokenType={0} SecurityPolicyUri={1}", selectedUserTokenPolicy.TokenType, selectedUserTokenPolicy.SecurityPolicyUri);

                String securityPolicyUri = selectedUserTokenPolicy.SecurityPolicyUri;
                // A token policy that has no security policy of its own takes the endpoint's
                // security policy. That policy is then used to encrypt or sign the token.
                if (endpoint != null && string.IsNullOrEmpty(securityPolicyUri))
                {
                    securityPolicyUri = endpoint.SecurityPolicyUri;
                }

                if (selectedUserTokenPolicy.TokenType == UserTokenType.Anonymous)
                {
                    AnonymousIdentityToken token = new AnonymousIdentityToken();
                    // The anonymous token carries the PolicyId of the policy that was chosen. Its
                    // signature is left empty.
                    token.PolicyId = selectedUserTokenPolicy.PolicyId;

                    tokenSignature = new SignatureData();

                    return token;
                }

                if (selectedUserTokenPolicy.TokenType == UserTokenType.UserName)
                {
                    UserNameIdentityToken token = new UserNameIdentityToken();
                    token.PolicyId = selectedUserTokenPolicy.PolicyId;
                    token.UserName = identity.UserName;
                    // The password is held in clear form first. Encrypt, or the plaintext path
                    // below, then produces the bytes that are sent.
                    token.DecryptedPassword = identity.Password;

                    // Get the certificate and nonce for the destination.
                    if (serverCertificate != null)
                    {
                        TraceBase<TraceClientModuleInfo>.Info(
                            "Encrypting UserName: Certificate={0} Nonce={1} Policy={2}",
                            serverCertificate.Thumbprint,
                            ( ByteString )serverNonce,
                            securityPolicyUri
                        );

                        // encrypt with the public key from the server certificate
                        token.Encrypt(Application.SecurityProvider, serverCertificate, serverNonce, securityPolicyUri);

                        // A null EncryptionAlgorithm after Encrypt means the policy left the
                        // password unencrypted. Going on then requires permission from
                        // CheckAllowInsecureCredentials.
                        if (token.EncryptionAlgorithm == null)
                        {
                            CheckAllowInsecureCredentials(
                                 "The UserToken SecurityPolicy provided by the Server allows unencrypted passwords",
                                 token.EncryptionAlgorithm,
                                 serverNonce,
                                 StatusCodes.BadSecurityModeInsufficient
                             );

                            // send unencrypted password for non RSA encryption
                            TraceBase<TraceClientModuleInfo>.Error("Sending Plaintext UserName/Password because of security policy {0}!", securityPolicyUri);
                        }
                        else
                        {
                            // a nonce with a length less than 32 bytes is invalid for encryption (OPC Security requirement)
                            if ((serverNonce == null) || (serverNonce.Length < 32))
                            {
                                // An encrypted password with a nonce that is null or shorter than
                                // 32 bytes also needs permission. If permission is granted, the
                                // error is traced and the token is still sent.
                                CheckAllowInsecureCredentials(
                                    "The Server did not provide enough random data to use for encryption",
                                    token.EncryptionAlgorithm,
                                    serverNonce,
                                    StatusCodes.BadNonceInvalid
                                );

                                TraceBase<TraceClientModuleInfo>.Error(
                                    StatusCodes.BadNonceInvalid,
                                    "The serverNonce is not valid for encrypting a password: {0}",
                                    serverNonce
                                );
                            }
                        }
                    }
                    else
                    {
                        // no server certificate for encryption
                        if (HasUserTokenWithUsernameAndPolicyNone(endpoint))
                        {
                            CheckAllowInsecureCredentials(
                                "The Server does not have a Certificate available for the selected Endpoint",
                                token.EncryptionAlgorithm,
                                serverNonce,
                                StatusCodes.BadSecurityModeInsufficient
                            );

                            //send plaintext password
                            TraceBase<TraceClientModuleInfo>.Error("Sending Plaintext UserName/Password!");

                            // The plaintext password is sent as its UTF-8 bytes.
                            token.Password = TypeUtils.UTF8.GetBytes(token.DecryptedPassword);
                        }
                        else
                        {
                            // throw exception without sending the password
                            throw new StatusException(
                                StatusCodes.BadSecurityPolicyRejected,
                                "Cannot send user credentials over an insecure connection [{0}].",
                                "The server does not provide a certificate which is required for encryption the password"
                            );
                        }
                    }

                    tokenSignature = new SignatureData();
                    return token;
                }

                if (selectedUserTokenPolicy.TokenType == UserTokenType.Certificate)
                {
                    // The Certificate policy needs the identity to carry a certificate. If it does
                    // not, the method fails with a configuration error instead of sending an
                    // unsigned token.
                    if (identity.Certificate == null)
                    {
                        throw new StatusException(StatusCodes.BadConfigurationError, "IdentityType.Certificate is selected, but Certificate is not set at the UserIdentity.");
                    }

                    X509IdentityToken token = new X509IdentityToken();
                    token.PolicyId = selectedUserTokenPolicy.PolicyId;
                    token.Certificate = identity.Certificate;
                    // The token carries both the certificate object and its raw encoded bytes.
                    token.CertificateData = identity.Certificate.GetRawData(false);

                    if (serverCertificate != null)
                    {
                        // create the proof of possession.
                        byte[] dataToSign = SecurityUtils.Concat(serverCertificate.GetRawData(false), serverNonce);
                        tokenSignature = token.Sign(Application.SecurityProvider, dataToSign, securityPolicyUri);
                    }
                    else
                    {
                        // Without a server certificate there is nothing to bind the proof to, so
                        // the signature is left empty.
                        tokenSignature = new SignatureData();
                    }
                    return token;
                }

                if (selectedUserTokenPolicy.TokenType == UserTokenType.IssuedToken)
                {
                    IssuedIdentityToken token = new IssuedIdentityToken();
                    token.PolicyId = selectedUserTokenPolicy.PolicyId;
                    // The XML token text is converted to UTF-8 bytes. It is then encrypted, or
                    // copied as it is, by the same rules as a UserName password.
                    token.DecryptedTokenData = Encoding.UTF8.GetBytes(identity.XmlToken);

                    // Get the certificate and nonce for the destination.
                    if (serverCertificate != null)
                    {
                        TraceBase<TraceClientModuleInfo>.Info(
                            "Encrypting IssuedToken: Certificate={0} Nonce={1} Policy={2}",
                            serverCertificate.Thumbprint,
                            ( ByteString )serverNonce,
                            securityPolicyUri
                        );
                        token.Encrypt(
                            Application.SecurityProvider,
                            serverCertificate,
                            serverNonce,
                            securityPolicyUri);

                        // A null EncryptionAlgorithm means the token data stays unencrypted, so
                        // permission is required before the token is sent.
                        if (token.EncryptionAlgorithm == null)
                        {
                            CheckAllowInsecureCredentials(
                                "The UserToken SecurityPolicy provided by the Server allows unencrypted passwords",
                                token.EncryptionAlgorithm,
                                serverNonce,
                                StatusCodes.BadSecurityModeInsufficient
                            );

                            // send unencrypted password for non RSA encryption
                            TraceBase<TraceClientModuleInfo>.Error("Sending Plaintext UserName/Password because of security policy {0}!", securityPolicyUri);
                        }
                        else
                        {
                            // a nonce with a length less than 32 bytes is invalid for encryption (OPC Security requirement)
                            if ((serverNonce == null) || (serverNonce.Length < 32))
                            {
                                // Just as for passwords, a nonce that is null or shorter than 32
                                // bytes needs permission. If permission is granted, the error is
                                // traced and the token is still sent.
                                CheckAllowInsecureCredentials(
                                    "The Server did not provide enough random data to use for encryption",
                                    token.EncryptionAlgorithm,
                                    serverNonce,
                                    StatusCodes.BadNonceInvalid
                                );

                                TraceBase<TraceClientModuleInfo>.Error(
                                    StatusCodes.BadNonceInvalid,
                                    "The serverNonce is not valid for encrypting a password: {0}",
                                    serverNonce
                                );
                            }
                        }
                    }
                    else
                    {
                        // no server certificate for encryption
                        if (HasUserTokenWithUsernameAndPolicyNone(endpoint))
                        {
                            // The check for a plaintext UserName policy is reused here to decide
                            // whether an issued token may travel without a server certificate.
                            CheckAllowInsecureCredentials(
                                "The Server does not have a Certificate available for the selected Endpoint",
                                token.EncryptionAlgorithm,
                                serverNonce,
                                StatusCodes.BadSecurityModeInsufficient
                            );

                            //send plaintext password
                            TraceBase<TraceClientModuleInfo>.Error("Sending Plaintext IssuedToken!");

                            // Without encryption, the token bytes are sent exactly as they were
                            // encoded from the XML text.
                            token.TokenData = token.DecryptedTokenData;
                        }
                        else
                        {
                            // throw exception without sending the password
                            throw new StatusException(
                                StatusCodes.BadSecurityPolicyRejected,
                                "Cannot send user credentials over an insecure connection [{0}].",
                                "The server does not provide a certificate which is required for encryption the IssuedToken"
                            );
                        }
                    }

                    tokenSignature = new SignatureData();
                    return token;
                }
            }

            // This is reached when no token policy matched. An anonymous or null identity still
            // gets an AnonymousIdentityToken, but with no PolicyId set.
            if (identity == null || identity.IdentityType == UserIdentityType.Anonymous)
            {
                AnonymousIdentityToken token = new AnonymousIdentityToken();
                tokenSignature = new SignatureData();
                return token;
            }

            // Any identity that is not anonymous and has no matching, supported policy ends here,
            // with BadNotSupported.
            throw new StatusException(StatusCodes.BadNotSupported, "The current endpoint does not support the specified user identity token.");
        }
        #endregion
    }
}
