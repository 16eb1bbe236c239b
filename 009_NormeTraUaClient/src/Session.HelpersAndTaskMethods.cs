/*
 * Gathers private helpers of the session and the Task-based wrappers over its Begin/End
 * operations. The helpers rank OPC UA security policy URIs, probe whether a policy's crypto
 * provider can be built, validate certificates, build request headers, derive discovery URLs, turn
 * subscription times into counts, and fold server diagnostic infos into event filter errors.
 * ChangeSessionState is where state shared with the rest of the class changes under m_lock: it
 * starts or stops the watchdog timer, drops the reconnect timer, and on Closed disposes the inner
 * session and clears the publish queues before the new state is stored. The Task methods wrap the
 * Begin/End pairs with Task.Factory.FromAsync, and the shorter overloads forward to fuller ones
 * with default values.
 */
using System;
using System.Collections.Generic;
using System.Threading;
using NormeTra.UaBase;
using System.Threading.Tasks;
using static NormeTra.UaBase.TraceBase<NormeTra.UaClient.TraceClientModuleInfo>;

namespace NormeTra.UaClient
{
    #region Session class

    /// <summary>
    /// Encapsulates the session to an UA server and provides methods to access server functionality.
    /// </summary>
    public partial class Session : IDisposable, IMapperContext
    {
        #region Private Methods

        /// <summary>
        /// The probe creates a crypto provider for the policy and disposes it at once, so the
        /// answer only tells whether such a provider can be built here. Any exception from creation
        /// or disposal counts as unsupported, and the token is skipped with an info trace instead
        /// of failing the caller.
        /// </summary>
        private bool IsSecurityPolicySupportedForUserNameToken(string securityPolicyUri, ICertificate serverCertificate)
        {
            // An empty or null policy URI is treated as supported without any probing.
            if (string.IsNullOrEmpty(securityPolicyUri))
            {
                return true;
            }

            // check if we support getting the cryptoprovider
            try
            {
                Application.SecurityProvider.CreateCryptoProvider(new CryptoProviderSettings() { SecurityProfileUri = securityPolicyUri }).Dispose();
            }
            catch (Exception)
            {
                TraceBase<TraceStackModuleInfo>.Info("Ignoring UserIdentityToken with unsupported SecurityPolicyUri={0}", securityPolicyUri);
                return false;
            }

            return true;
        }

        /// <summary>
        /// Ranks policies in the fixed order None, Basic128Rsa15, Basic256, Basic256Sha256,
        /// Aes128_Sha256_RsaOaep and returns true only when the first argument ranks strictly
        /// higher than the second. Example: Basic256 against Basic128Rsa15 returns true,
        /// Basic128Rsa15 against Basic256 breaks out of the switch and returns false, and two equal
        /// policies return false. Comparisons are ordinal, so URIs must match exactly.
        /// </summary>
        private bool IndicatesSecurityProfileBetterSecurity(string securityProfileToCheck, string securityProfileToCheckAgainst)
        {
            // An empty reference counts as beaten by anything, even by an empty candidate, because
            // this check runs first.
            if (string.IsNullOrEmpty(securityProfileToCheckAgainst))
            {
                return true;
            }

            // Reached only with a reference present; an empty candidate never beats it.
            if (string.IsNullOrEmpty(securityProfileToCheck))
            {
                return false;
            }

            switch (securityProfileToCheck)
            {
                // None ranks lowest and beats nothing.
                case "http://opcfoundation.org/UA/SecurityPolicy#None":
                {
                    return false;
                }

                // Basic128Rsa15 beats only None.
                case "http://opcfoundation.org/UA/SecurityPolicy#Basic128Rsa15":
                {
                    if (string.Equals("http://opcfoundation.org/UA/SecurityPolicy#None", securityProfileToCheckAgainst, StringComparison.Ordinal))
                    {
                        return true;
                    }

                    break;
                }

                // Basic256 beats None and Basic128Rsa15.
                case "http://opcfoundation.org/UA/SecurityPolicy#Basic256":
                {
                    if (string.Equals("http://opcfoundation.org/UA/SecurityPolicy#None", securityProfileToCheckAgainst, StringComparison.Ordinal))
                    {
                        return true;
                    }

                    if (string.Equals("http://opcfoundation.org/UA/SecurityPolicy#Basic128Rsa15", securityProfileToCheckAgainst, StringComparison.Ordinal))
                    {
                        return true;
                    }

                    break;
                }

                // Basic256Sha256 beats the three policies ranked below it.
                case "http://opcfoundation.org/UA/SecurityPolicy#Basic256Sha256":
                {
                    if (string.Equals("http://opcfoundation.org/UA/SecurityPolicy#None", securityProfileToCheckAgainst, StringComparison.Ordinal))
                    {
                        return true;
                    }

                    if (string.Equals("http://opcfoundation.org/UA/SecurityPolicy#Basic128Rsa15", securityProfileToCheckAgainst, StringComparison.Ordinal))
                    {
                        return true;
                    }

                    if (string.Equals("http://opcfoundation.org/UA/SecurityPolicy#Basic256", securityProfileToCheckAgainst, StringComparison.Ordinal))
                    {
                        return true;
                    }

                    break;
                }

                // Aes128_Sha256_RsaOaep beats every policy ranked below it, including
                // Basic256Sha256.
                case "http://opcfoundation.org/UA/SecurityPolicy#Aes128_Sha256_RsaOaep":
                {
                    if (string.Equals("http://opcfoundation.org/UA/SecurityPolicy#None", securityProfileToCheckAgainst, StringComparison.Ordinal))
                    {
                        return true;
                    }

                    if (string.Equals("http://opcfoundation.org/UA/SecurityPolicy#Basic128Rsa15", securityProfileToCheckAgainst, StringComparison.Ordinal))
                    {
                        return true;
                    }

                    if (string.Equals("http://opcfoundation.org/UA/SecurityPolicy#Basic256", securityProfileToCheckAgainst, StringComparison.Ordinal))
                    {
                        return true;
                    }

                    if (string.Equals("http://opcfoundation.org/UA/SecurityPolicy#Basic256Sha256", securityProfileToCheckAgainst, StringComparison.Ordinal))
                    {
                        return true;
                    }

                    break;
                }
                // Aes256_Sha256_RsaPss returns false against every reference, None included.
                case "http://opcfoundation.org/UA/SecurityPolicy#Aes256_Sha256_RsaPss":
                {
                    return false;
                }
            }

            // Unknown candidate URIs and candidates not ranked above the reference end here.
            return false;
        }

        /// <summary>
        /// Fails with BadCertificateInvalid when an own certificate is required but the application
        /// has none; otherwise hands the certificate, its chain, the expected application URI and
        /// the endpoint URL to the application's validator with this session as context. Exceptions
        /// thrown by the validator are not caught here and reach the caller.
        /// </summary>
        private void ValidateCertificate(ICertificate certificate, ICertificate[] chain, string applicationUri, string endpointUrl, bool checkOwnCertificate)
        {
            if (checkOwnCertificate && Application.ApplicationCertificate == null)
            {
                throw new StatusException(StatusCodes.BadCertificateInvalid, "The client application does not have a certificate assigned. Secured connections are not possible.");
            }

            Application.CertificateValidator.Validate(certificate, chain, applicationUri, endpointUrl, this);
        }

        #endregion

        #region Inner Helper Methods

        /// <summary>
        /// Checks that the session is in specified state.
        /// </summary>
        protected void CheckSessionState(State state)
        {
            // Requires an exact match with the given state; the exception text names the state the
            // session is actually in.
            if (m_state != state)
            {
                throw new InvalidOperationException("The operation is not available because the session is in the '" + m_state.ToString() + "' state.");
            }
        }

        /// <summary>
        /// Caps the watchdog cycle at half of the revised session timeout, so at least two cycles
        /// fit into one timeout. Example: timeout 10000 and cycle 6000 give a cycle of 5000; a
        /// cycle of 4000 is left unchanged.
        /// </summary>
        private void AdaptWatchDogTimes()
        {
            if (WatchdogCycleTime > RevicedSessionTimeout / 2)
            {
                if (IncludeInfo)
                {
                    Info("Overriding WatchdogCycleTime to {0}.", (uint)RevicedSessionTimeout / 2u);
                }

                // The timeout is cast to uint before dividing, so odd values truncate, e.g. 10001
                // becomes 5000.
                WatchdogCycleTime = (uint)RevicedSessionTimeout / 2u;
            }
        }

        /// <summary>
        /// Every change happens under m_lock so the timers, queues and m_state move together.
        /// m_state is written last, which keeps the old state readable for the trace block and for
        /// the checks made during the transition.
        /// </summary>
        private void ChangeSessionState(State state)
        {
            lock (m_lock)
            {
                if (IncludeData)
                {
                    TraceBlock block = StartDataBlock();

                    Data(block, "Session.State {");
                    Data(block, "   OldState = {0}", m_state);
                    Data(block, "   NewState = {0}", state);
                    Data(block, "}");

                    EndDataBlock(block);
                }

                // set up the watchdog timer when entering the connected state.
                if (state == State.Connected)
                {
                    // A timer is created only if none exists, so entering Connected again keeps
                    // the running timer. The adapted cycle time is used both as due time and as
                    // period, and the current m_connectCounter value is captured as the timer
                    // state at creation.
                    if (m_watchdogTimer == null)
                    {
                        AdaptWatchDogTimes();
                        // AdaptWatchDogTimes runs first so the pending read time and the timer
                        // both use the capped cycle.
                        m_watchdogReadPending = false;
                        m_watchdogReadTime = Utils.GetTickCount() + WatchdogCycleTime;
                        m_watchdogTimer = new Timer(OnWatchdogCycle, m_connectCounter, (int)WatchdogCycleTime, (int)WatchdogCycleTime);
                    }
                }
                else
                {
                    // cleanup the watchdog timer when leaving the connected state.
                    if (m_watchdogTimer != null)
                    {
                        // The pending flag and read time are reset before the timer is disposed,
                        // so no stale read is considered outstanding after leaving Connected.
                        m_watchdogReadPending = false;
                        m_watchdogReadTime = Utils.GetTickCount();
                        m_watchdogTimer.Dispose();
                        m_watchdogTimer = null;
                    }
                }

                // The reconnect timer is discarded on Connected, Closed and Disconnecting; all
                // other states keep it running.
                if (state == State.Connected || state == State.Closed || state == State.Disconnecting)
                {
                    if (m_reconnectTimer != null)
                    {
                        m_reconnectTimer.Dispose();
                        m_reconnectTimer = null;
                    }
                }

                // cleanup session when closed.
                if (state == State.Closed)
                {
                    // On Closed the inner session is disposed and released, queued publish
                    // requests are dropped and m_connectedOnce is reset, so a later connect starts
                    // from scratch.
                    if (m_session != null)
                    {
                        m_session.Dispose();
                        m_session = null;
                    }
                 
                    m_publishRequests.Clear();
                    m_publishQueue.Clear();
                    m_connectedOnce = false;
                }

                // Any state other than Connected forgets the last known server state.
                if (state != State.Connected)
                {
                    m_lastServerState = ServerState.Unknown;
                }

                m_state = state;
            }
        }

        /// <summary>
        /// Creates a request header from a request settings.
        /// </summary>
        protected RequestHeader GetRequestHeader(RequestSettings settings)
        {
            // A null settings object falls back to DefaultRequestSettings, so every field below
            // has a source.
            if (settings == null)
            {
                settings = DefaultRequestSettings;
            }

            var header = new RequestHeader();

            header.RequestHandle = settings.RequestId;
            header.Timestamp = DateTime.UtcNow;
            header.AuditEntryId = null;
            header.AuthenticationToken = m_authenticationToken;
            header.ReturnDiagnostics = (uint)settings.DiagnosticsMasks;
            header.TimeoutHint = (uint)settings.OperationTimeout;

            // A zero handle means none was supplied, so one is generated from m_requestCounter.
            // Any generated value below 1000000, including a negative one, is replaced by 1000000
            // and the counter is set to match; e.g. a counter yielding 5 gives handle 1000000, and
            // the next call continues from there.
            if (header.RequestHandle == 0)
            {
                int handle = Utils.IncrementIdentifier(ref m_requestCounter);

                if (handle < 1000000)
                {
                    handle = m_requestCounter = 1000000;
                }

                header.RequestHandle = (uint)handle;
            }

            // The timeout hint never exceeds the secure channel timeout; e.g. 120000 with a
            // channel timeout of 60000 becomes 60000.
            if (header.TimeoutHint > SecureChannelTimeout)
            {
                header.TimeoutHint = (uint)SecureChannelTimeout;
            }

            return header;
        }

        /// <summary>
        /// Gets the discovery path in the url.
        /// </summary>
        private Uri GetDiscoveryUrlFromUrl(Uri endpointUrl, string transportProfileUri)
        {
            // Only the two SOAP/HTTP transport profiles, or no profile at all, get the discovery
            // suffix; any other profile returns the URL unchanged.
            if (!String.IsNullOrEmpty(transportProfileUri))
            {
                if (transportProfileUri != "http://opcfoundation.org/UA-Profile/Transport/soaphttp-wssc-uaxml" &&
                    transportProfileUri != "http://opcfoundation.org/UA-Profile/Transport/soaphttp-wssc-uaxml-uabinary")
                {
                    return endpointUrl;
                }
            }

            // A null URL is returned as is, since UriBuilder needs an instance.
            if (endpointUrl == null)
            {
                return endpointUrl;
            }

            UriBuilder builder = new UriBuilder(endpointUrl);

            // For http, net.pipe and net.tcp a path of /UA becomes /UA/discovery, while a path
            // already ending in /discovery is kept; other schemes are returned as rebuilt by
            // UriBuilder without a suffix.
            switch (builder.Scheme)
            {
                case "http":
                case "net.pipe":
                case "net.tcp":
                {
                    if (endpointUrl.PathAndQuery.EndsWith("/discovery"))
                    {
                        return builder.Uri;
                    }

                    builder.Path += "/discovery";
                    break;
                }
            }

            return builder.Uri;
        }

        /// <summary>
        /// Adjusts the intervals to reapproximate the MaxKeepAliveTime and LifetimeCount best possible.
        /// </summary>
        private void AdjustSubscriptionIntervals(
            double requestedPublishingInterval,
            double requestedMaxKeepAliveTime,
            double requestedLifetime,
            out uint requestedMaxKeepAliveCount,
            out uint requestedLifetimeCount)
        {
            // A non-positive interval is replaced by 100 only for computing the counts; the
            // caller's value is unaffected since the parameter is local.
            if (requestedPublishingInterval <= 0)
            {
                requestedPublishingInterval = 100;
            }

            // Counts are truncated quotients. Example: interval 500 and keep-alive time 3000 give
            // a count of 6.
            requestedMaxKeepAliveCount = (uint)(requestedMaxKeepAliveTime/requestedPublishingInterval);

            if (requestedMaxKeepAliveCount < 1)
            {
                requestedMaxKeepAliveCount = 1;
            }

            // With lifetime 10000 and interval 500 this gives 20; both counts are raised to at
            // least 1.
            requestedLifetimeCount = (uint)(requestedLifetime/requestedPublishingInterval);

            if (requestedLifetimeCount < 1)
            {
                requestedLifetimeCount = 1;
            }

            // The lifetime count must cover at least three keep-alive periods. Continuing the
            // example, 20 is kept since it exceeds 18, while a lifetime of 5000 would give 10 and
            // be raised to 18.
            if (requestedLifetimeCount < requestedMaxKeepAliveCount*3)
            {
                requestedLifetimeCount = requestedMaxKeepAliveCount*3;
            }
        }

        /// <summary>
        /// Appends one endpoint to a trace block the caller has already started and will end. The
        /// server certificate is decoded only to report its key size; if decoding fails a warning
        /// is logged and the remaining lines are still written.
        /// </summary>
        private void TraceEndpoint(TraceBlock block, EndpointDescription endpoint, string name)
        {
            Data(block, "   {0} [", name);
            Data(block, "      EndpointUrl = {0}", endpoint.EndpointUrl);
            Data(block, "      SecurityLevel = {0}", endpoint.SecurityLevel);
            Data(block, "      SecurityMode = {0}", endpoint.SecurityMode);
            Data(block, "      SecurityPolicyUri = {0}", endpoint.SecurityPolicyUri);
            Data(block, "      TransportProfileUri = {0}", endpoint.TransportProfileUri);

            if (endpoint.ServerCertificate != null)
            {
                try
                {
                    Certificate certificate = new Certificate(endpoint.ServerCertificate, true);
                    Data(block, "      PublicKeySize = {0}", certificate.PublicKeySize);
                }
                catch (Exception e)
                {
                    Warning(e, "Could not load server certificate of endpoint");
                }
            }

            Data(block, "   ]");
        }

        /// <summary>
        /// Uses the current ConnectionStatus as the previous status.
        /// </summary>
        private void RaiseConnectionStatusUpdateEvent(ServerConnectionStatus status, StatusCode error)
        {
            RaiseConnectionStatusUpdateEvent(status, ConnectionStatus, error);
        }

        private void RaiseConnectionStatusUpdateEvent(ServerConnectionStatus status, ServerConnectionStatus previousStatus, StatusCode error)
        {
            // No event is raised and ConnectionStatus is left alone when the status did not
            // change.
            if (previousStatus == status)
            {
                return;
            }

            // The property is updated before handlers run, so they already see the new status.
            ConnectionStatus = status;

            // Copying the delegate to a local keeps the null check and the invocation on the same
            // handler list even if handlers are removed concurrently.
            ServerConnectionStatusUpdateEventHandler callbacks = ConnectionStatusUpdate;

            if (callbacks != null)
            {
                var args = new ServerConnectionStatusUpdateEventArgs(status, previousStatus, error);

                try
                {
                    if (IncludeProgramFlow)
                    {
                        ProgramFlow("=> Calling ConnectionStatusUpdate EventHandler");
                    }

                    // Exceptions from handlers are logged and swallowed so they never break the
                    // connection logic that raised the event.
                    callbacks(this, args);
                }
                catch (Exception e)
                {
                    Error(e, "Unexpected error raising ConnectionStatusUpdate event.");
                }
                finally
                {
                    if (IncludeProgramFlow)
                    {
                        ProgramFlow("<= Calling ConnectionStatusUpdate EventHandler");
                    }
                }
            }
        }

        /// <summary>
        /// Applies only to event monitored items: the EventFilterResult is kept as FilterErrors
        /// only when some clause is bad, otherwise FilterErrors is cleared. For kept errors each
        /// status code is rebuilt with its matching diagnostic info and the server string table,
        /// after which the diagnostic lists are set to null so the details live only on the status
        /// codes.
        /// </summary>
        private void UpdateFilterResult(MonitoredItem monitoredItem, ExtensionObject result, DiagnosticInfoCollection diagnosticInfos, IList<string> stringTable)
        {
            var item = monitoredItem as EventMonitoredItem;

            // ignore non-event items.
            if (item == null)
            {
                return;
            }

            if (result != null)
            {
                // A result whose body is not an EventFilterResult is treated like no result.
                var filterResult = result.Body as EventFilterResult;

                // has result.
                if (filterResult != null)
                {
                    if (!IsEventFilterResultGood(filterResult))
                    {
                        item.FilterErrors = filterResult;
                    }
                    else
                    {
                        item.FilterErrors = null;
                    }
                }
                else
                {
                    item.FilterErrors = null;
                }
            }
            else
            {
                item.FilterErrors = null;
            }

            if (item.FilterErrors != null)
            {
                if (item.FilterErrors.SelectClauseResults != null &&
                    item.FilterErrors.SelectClauseDiagnosticInfos != null)
                {
                    var nodeClauseResults = item.FilterErrors.SelectClauseResults;

                    // The index ii selects the diagnostic entry belonging to the same select
                    // clause.
                    for (int ii = 0; ii < item.FilterErrors.SelectClauseResults.Count; ii++)
                    {
                        nodeClauseResults[ii] = new StatusCode(
                            nodeClauseResults[ii],
                            ii,
                            item.FilterErrors.SelectClauseDiagnosticInfos,
                            stringTable);
                    }

                    item.FilterErrors.SelectClauseDiagnosticInfos = null;
                }

                if (item.FilterErrors.WhereClauseResult != null)
                {
                    var whereResult = item.FilterErrors.WhereClauseResult;

                    if (whereResult.ElementResults != null && whereResult.ElementDiagnosticInfos != null)
                    {
                        // Each where-clause element gets its diagnostics the same way, by position
                        // in ElementDiagnosticInfos.
                        for (int ii = 0; ii < whereResult.ElementResults.Count; ii++)
                        {
                            whereResult.ElementResults[ii].StatusCode = new StatusCode(
                                whereResult.ElementResults[ii].StatusCode,
                                ii,
                                whereResult.ElementDiagnosticInfos,
                                stringTable);

                            if (whereResult.ElementResults[ii].OperandStatusCodes != null &&
                                whereResult.ElementResults[ii].OperandDiagnosticInfos != null)
                            {
                                // Operand status codes are matched to OperandDiagnosticInfos by
                                // their own index jj within the element.
                                for (int jj = 0;
                                    jj < whereResult.ElementResults[ii].OperandStatusCodes.Count;
                                    jj++)
                                {
                                    whereResult.ElementResults[ii].OperandStatusCodes[jj] = new StatusCode(
                                        whereResult.ElementResults[ii].OperandStatusCodes[jj],
                                        jj,
                                        whereResult.ElementResults[ii].OperandDiagnosticInfos,
                                        stringTable);
                                }

                                whereResult.ElementResults[ii].OperandDiagnosticInfos = null;
                            }
                        }

                        whereResult.ElementDiagnosticInfos = null;
                    }
                }
            }
        }

        /// <summary>
        /// Returns false at the first bad select-clause status or bad where-clause element status,
        /// and true when none is bad, including when both lists are empty.
        /// </summary>
        private bool IsEventFilterResultGood(EventFilterResult result)
        {
            foreach (var result2 in result.SelectClauseResults)
            {
                if (result2.IsBad())
                {
                    return false;
                }
            }

            foreach (var element in result.WhereClauseResult.ElementResults)
            {
                if (element.StatusCode.IsBad())
                {
                    return false;
                }
            }

            return true;
        }

        #endregion

        #region Task Based Methods

        /// <summary>
        /// Connects to the server selected via a discovery URL.
        /// </summary>
        public Task ConnectAsync(string discoveryUrl, SecuritySelection securitySelection, string transportProfileUri, RetryInitialConnect retryInitialConnect, RequestSettings settings)
        {
            // The lambda form is needed because FromAsync's typed overloads take at most three
            // arguments besides the state. The task completes when EndConnect returns, and an
            // exception from EndConnect faults the task.
            return Task.Factory.FromAsync(
                (AsyncCallback callback, object asyncState) => BeginConnect(discoveryUrl, securitySelection, transportProfileUri, retryInitialConnect, settings, callback, asyncState),
                EndConnect,
                null);
        }

        /// <summary>
        /// Connects to the specified endpoint.
        /// </summary>
        public Task ConnectAsync(EndpointDescription endpoint, RetryInitialConnect retryInitialConnect, RequestSettings settings)
        {
            // Three arguments fit a typed FromAsync overload, so BeginConnect is passed as a
            // method group.
            return Task.Factory.FromAsync<EndpointDescription, RetryInitialConnect, RequestSettings>(
                BeginConnect,
                EndConnect,
                endpoint,
                retryInitialConnect,
                settings,
                null);
        }

        /// <summary>
        /// Connects to the specified endpoint and validates the endpoints returned by the server.
        /// </summary>
        public Task ConnectAsync(EndpointDescription endpoint, RetryInitialConnect retryInitialConnect, ValidateEndpoints validateEndpoints, IList<EndpointDescription> receivedEndpoints, RequestSettings settings)
        {
            // Five arguments plus callback and state exceed the typed overloads, hence the lambda;
            // EndConnect finishes it as for the other connects.
            return Task.Factory.FromAsync(
                (AsyncCallback callback, object asyncState) => BeginConnect(endpoint, retryInitialConnect, validateEndpoints, receivedEndpoints, settings, callback, asyncState),
                EndConnect,
                null);
        }

        /// <summary>
        /// Waits for a reverse connection from the server selected via a discovery URL.
        /// </summary>
        public Task ReverseConnectAsync(string discoveryUrl, SecuritySelection securitySelection, string transportProfileUri, RetryInitialConnect retryInitialConnect, RequestSettings settings)
        {
            // Same wrapping as ConnectAsync, but completion comes from EndReverseConnect.
            return Task.Factory.FromAsync(
                (AsyncCallback callback, object asyncState) => BeginReverseConnect(discoveryUrl, securitySelection, transportProfileUri, retryInitialConnect, settings, callback, asyncState),
                EndReverseConnect,
                null);
        }

        /// <summary>
        /// Waits for a reverse connection from the specified endpoint.
        /// </summary>
        public Task ReverseConnectAsync(EndpointDescription endpoint, RetryInitialConnect retryInitialConnect, RequestSettings settings)
        {
            return Task.Factory.FromAsync<EndpointDescription, RetryInitialConnect, RequestSettings>(
                BeginReverseConnect,
                EndReverseConnect,
                endpoint,
                retryInitialConnect,
                settings,
                null);
        }

        /// <summary>
        /// Waits for a reverse connection from the specified endpoint and validates the endpoints returned by the server.
        /// </summary>
        public Task ReverseConnectAsync(EndpointDescription endpoint, RetryInitialConnect retryInitialConnect, ValidateEndpoints validateEndpoints, IList<EndpointDescription> receivedEndpoints, RequestSettings settings)
        {
            // Receives the endpoints from the reverse connection and checks them with
            // validateEndpoints before EndReverseConnect completes the task.
            return Task.Factory.FromAsync(
                (AsyncCallback callback, object asyncState) => BeginReverseConnect(endpoint, retryInitialConnect, validateEndpoints, receivedEndpoints, settings, callback, asyncState),
                EndReverseConnect,
                null);
        }

        /// <summary>
        /// Disconnects from the server and deletes the subscriptions.
        /// </summary>
        public Task DisconnectAsync()
        {
            // The parameterless form deletes subscriptions and uses default request settings.
            return DisconnectAsync(SubscriptionCleanupPolicy.Delete, null);
        }

        /// <summary>
        /// Disconnects from the server.
        /// </summary>
        public Task DisconnectAsync(SubscriptionCleanupPolicy cleanupPolicy)
        {
            return DisconnectAsync(cleanupPolicy, null);
        }

        /// <summary>
        /// Disconnects from the server.
        /// </summary>
        public Task DisconnectAsync(SubscriptionCleanupPolicy cleanupPolicy, RequestSettings settings)
        {
            // Null settings here are passed through to BeginDisconnect unchanged.
            return Task.Factory.FromAsync<SubscriptionCleanupPolicy, RequestSettings>(
                BeginDisconnect,
                EndDisconnect,
                cleanupPolicy,
                settings,
                null);
        }

        /// <summary>
        /// Cancels an outstanding request.
        /// </summary>
        public Task<uint> CancelAsync(uint requestHandle, RequestSettings settings)
        {
            // The value returned by EndCancel becomes the task result.
            return Task.Factory.FromAsync<uint, RequestSettings, uint>(
                BeginCancel,
                EndCancel,
                requestHandle,
                settings,
                null);
        }

        /// <summary>
        /// Reads the attributes of the specified nodes.
        /// </summary>
        public Task<List<DataValue>> ReadAsync(IList<ReadValueId> nodesToRead, uint maxAge, TimestampsToReturn timestampsToReturn, RequestSettings settings)
        {
            // Four arguments exceed the typed overloads, so the call is wrapped in a lambda with
            // FromAsync<TResult>.
            return Task.Factory.FromAsync<List<DataValue>>(
                (AsyncCallback callback, object asyncState) => BeginRead(nodesToRead, maxAge, timestampsToReturn, settings, callback, asyncState),
                EndRead,
                null);
        }

        /// <summary>
        /// Reads the attributes of the specified nodes.
        /// </summary>
        public Task<List<DataValue>> ReadAsync(IList<ReadValueId> nodesToRead, uint maxAge, TimestampsToReturn timestampsToReturn)
        {
            return ReadAsync(nodesToRead, maxAge, timestampsToReturn, null);
        }

        /// <summary>
        /// Reads the attributes of the specified nodes.
        /// </summary>
        public Task<List<DataValue>> ReadAsync(IList<ReadValueId> nodesToRead, uint maxAge)
        {
            // Uses DefaultTimestampToReturn and default request settings.
            return ReadAsync(nodesToRead, maxAge, DefaultTimestampToReturn, null);
        }

        /// <summary>
        /// Writes the attributes of the specified nodes.
        /// </summary>
        public Task<List<StatusCode>> WriteAsync(IList<WriteValue> nodesToWrite, RequestSettings settings)
        {
            return Task.Factory.FromAsync<IList<WriteValue>, RequestSettings, List<StatusCode>>(
                BeginWrite,
                EndWrite,
                nodesToWrite,
                settings,
                null);
        }

        /// <summary>
        /// Writes the attributes of the specified nodes.
        /// </summary>
        public Task<List<StatusCode>> WriteAsync(IList<WriteValue> nodesToWrite)
        {
            return WriteAsync(nodesToWrite, null);
        }

        /// <summary>
        /// Changes the user of the session to the current user identity.
        /// </summary>
        public Task ChangeUserAsync()
        {
            // Reapplies the identity currently held in UserIdentity, e.g. after it was changed in
            // place.
            return ChangeUserAsync(this.UserIdentity, null);
        }

        /// <summary>
        /// Changes the user of the session.
        /// </summary>
        public Task ChangeUserAsync(UserIdentity userIdentity, RequestSettings settings)
        {
            return Task.Factory.FromAsync<UserIdentity, RequestSettings>(
                BeginChangeUser,
                EndChangeUser,
                userIdentity,
                settings,
                null);
        }

        /// <summary>
        /// Changes the password of the current user.
        /// </summary>
        public Task ChangePasswordAsync(string oldUserPassword, string newUserPassword)
        {
            return ChangePasswordAsync(oldUserPassword, newUserPassword, null);
        }

        /// <summary>
        /// Changes the password of the current user.
        /// </summary>
        public Task ChangePasswordAsync(string oldUserPassword, string newUserPassword, RequestSettings settings)
        {
            return Task.Factory.FromAsync<string, string, RequestSettings>(
                BeginChangePassword,
                EndChangePassword,
                oldUserPassword,
                newUserPassword,
                settings,
                null);
        }

        /// <summary>
        /// Browses the hierarchical references of a node.
        /// </summary>
        public Task<BrowseResult> BrowseAsync(NodeId nodeToBrowse)
        {
            // The default context follows hierarchical references forward including subtypes; in
            // OPC UA, 0 for both limits means no cap on returned references and no node class
            // filter, and ResultMask 63 sets its six low bits.
            BrowseContext browseContext = new BrowseContext()
            {
                ReferenceTypeId = ReferenceTypeIds.HierarchicalReferences,
                BrowseDirection = BrowseDirection.Forward,
                IncludeSubtypes = true,
                MaxReferencesToReturn = 0,
                NodeClassMask = 0,
                ResultMask = 63
            };

            return BrowseAsync(nodeToBrowse, browseContext, null);
        }

        /// <summary>
        /// Browses the references of a node.
        /// </summary>
        public Task<BrowseResult> BrowseAsync(NodeId nodeToBrowse, BrowseContext browseContext)
        {
            return BrowseAsync(nodeToBrowse, browseContext, null);
        }

        /// <summary>
        /// Browses the references of a node.
        /// </summary>
        public Task<BrowseResult> BrowseAsync(NodeId nodeToBrowse, BrowseContext browseContext, RequestSettings settings)
        {
            return Task.Factory.FromAsync<NodeId, BrowseContext, RequestSettings, BrowseResult>(
                BeginBrowse,
                EndBrowse,
                nodeToBrowse,
                browseContext,
                settings,
                null);
        }

        /// <summary>
        /// Continues a browse operation.
        /// </summary>
        public Task<BrowseResult> BrowseNextAsync(byte[] continuationPoint)
        {
            return BrowseNextAsync(continuationPoint, null);
        }

        /// <summary>
        /// Continues a browse operation.
        /// </summary>
        public Task<BrowseResult> BrowseNextAsync(byte[] continuationPoint, RequestSettings settings)
        {
            // BrowseNext shares EndBrowse with BrowseAsync because both produce a BrowseResult.
            return Task.Factory.FromAsync<byte[], RequestSettings, BrowseResult>(
                BeginBrowseNext,
                EndBrowse,
                continuationPoint,
                settings,
                null);
        }

        /// <summary>
        /// Browses the references of a list of nodes.
        /// </summary>
        public Task<List<List<ReferenceDescription>>> BrowseListAsync(List<BrowseDescription> nodesToBrowse)
        {
            // The cast on null picks the overload taking a ViewDescription; no view, no reference
            // limit and default settings are used.
            return BrowseListAsync((ViewDescription)null, nodesToBrowse, 0, null);
        }

        #endregion
    }

    #endregion
}
