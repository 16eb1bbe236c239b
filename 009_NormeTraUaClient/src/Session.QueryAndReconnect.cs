/*
 * Handles query results and drives automatic reconnects for a client session. The QueryFirst and
 * QueryNext completion callbacks finish the call on the channel the request started on, merge
 * returned diagnostics into status codes, store the results and then complete or fail the
 * QueryAsyncResult that End methods wait on. For reconnects, BeginReconnectCycle starts a periodic
 * timer that calls OnReconnectCycle. Each tick builds either a reactivate request (when an
 * authentication token is held) or a reconnect request and passes it to BeginReactivate or
 * BeginReconnect. BeginReconnect tears down the old channel and either starts endpoint discovery
 * or creates a new session; OnReconnectComplete reports the outcome and transfers subscriptions.
 * m_lock guards the shared channel, pending request and timer fields, and m_connectCounter numbers
 * attempts so that stale ones can be recognized.
 */
using System;
using System.Collections.Generic;
using System.Threading;
using System.Security.Cryptography.X509Certificates;
using static NormeTra.UaBase.Utils;
using NormeTra.UaBase;
using NormeTra.UaSchema;	
		
namespace NormeTra.UaClient
{
    #region QueryDataSet Service

    /// <summary>
    /// A connection to a server.
    /// </summary>
    public partial class Session
    {
        #region Private Methods
        /// <summary>
        /// Handles a query complete event.
        /// </summary>
        private void OnQueryComplete(IAsyncResult result)
        {
            // Callback for a QueryFirst request. It takes the QueryAsyncResult from AsyncState,
            // ends the call, folds diagnostic infos into the matching status codes, stores the
            // results and signals completion, so anything waiting on the operation wakes with
            // either data or an error.
            TraceClientModule.ProgramFlow("=> Session.OnQueryComplete(SessionId={0})", m_sessionId);

            // get the async result.
            QueryAsyncResult operation = (QueryAsyncResult)result.AsyncState;

            // The try starts before EndQueryFirst so that any exception from ending the call, or
            // from the processing below, reaches operation.Fault and does not escape on the
            // callback thread.
            try
            {
                // call end.
                QueryDataSetCollection dataSets = null;
                byte[] continuationPoint = null;
                ParsingResultCollection results = null;
                DiagnosticInfoCollection diagnosticInfos = null;
                ContentFilterResult filterResult = null;

                // finish async operation.
                var responseHeader = operation.Session.EndQueryFirst(
                    result,
                    out dataSets,
                    out continuationPoint,
                    out results,
                    out diagnosticInfos,
                    out filterResult);

                // check if operation was cancelled.
                if (!ReferenceEquals(operation.Session, m_session))
                {
                    // If m_session was replaced while the request was in flight (BeginReconnect
                    // disposes it and sets it to null), the response belongs to an old channel.
                    // The call is still ended on that channel first, and the caller then gets
                    // BadOperationAbandoned.
                    operation.Fault(StatusCodes.BadOperationAbandoned);
                    return;
                }

                // process diagnostic items.
                if (results != null)
                {
                    // Diagnostics pair with results by index, so they are merged only when both
                    // lists have the same length. For example, with 3 results and 2 diagnostic
                    // infos, no status code is changed.
                    if (diagnosticInfos != null && diagnosticInfos.Count == results.Count)
                    {
                        for (int ii = 0; ii < results.Count; ii++)
                        {
                            if (diagnosticInfos[ii] != null)
                            {
                                // The diagnostic info refers to strings through the response
                                // header's string table, so the table is passed along to build the
                                // combined status code.
                                results[ii].StatusCode = new StatusCode(results[ii].StatusCode, diagnosticInfos[ii], responseHeader.StringTable);
                            }
                        }
                    }

                    // process the diagnostic infos.
                    for (int jj = 0; jj < results.Count; jj++)
                    {
                        StatusCodeCollection statusCodes = results[jj].DataStatusCodes;
                        DiagnosticInfoCollection infos = results[jj].DataDiagnosticInfos;

                        // Each result's per-data status codes are merged with their diagnostics
                        // under the same index-pairing rule. DataDiagnosticInfos is then cleared
                        // whether or not a merge happened, so callers see diagnostics only through
                        // the status codes.
                        if (statusCodes != null && infos != null && statusCodes.Count == infos.Count)
                        {
                            for (int kk = 0; kk < statusCodes.Count; kk++)
                            {
                                if (infos[kk] != null)
                                {
                                    statusCodes[kk] = new StatusCode(statusCodes[kk], infos[kk], responseHeader.StringTable);
                                }
                            }
                        }

                        // free the diagnostic infos.
                        results[jj].DataDiagnosticInfos = null;
                    }
                }

                if (filterResult != null)
                {
                    ContentFilterElementResultCollection operandResults = filterResult.ElementResults;
                    DiagnosticInfoCollection operandDiagnosticInfos = filterResult.ElementDiagnosticInfos;

                    // Unlike the results block above, a null ElementDiagnosticInfos still lets the
                    // operand loop run. Only a non-null list whose length differs from
                    // ElementResults skips the whole block.
                    if (operandResults != null && (operandDiagnosticInfos == null || operandResults.Count == operandDiagnosticInfos.Count))
                    {
                        // apply the diagnostics to the results.
                        if (operandDiagnosticInfos != null)
                        {
                            for (int ii = 0; ii < operandResults.Count; ii++)
                            {
                                if (operandDiagnosticInfos[ii] != null)
                                {
                                    operandResults[ii].StatusCode = new StatusCode(
                                        operandResults[ii].StatusCode,
                                        operandDiagnosticInfos[ii],
                                        responseHeader.StringTable);
                                }
                            }
                        }

                        // process the status codes.
                        for (int jj = 0; jj < operandResults.Count; jj++)
                        {
                            // Operand status codes and operand diagnostics are paired by index and
                            // merged only when both are present with equal counts; the operand
                            // diagnostics are cleared afterwards in every case.
                            StatusCodeCollection statusCodes = operandResults[jj].OperandStatusCodes;
                            DiagnosticInfoCollection infos = operandResults[jj].OperandDiagnosticInfos;

                            if (statusCodes != null && infos != null && statusCodes.Count == infos.Count)
                            {
                                for (int kk = 0; kk < statusCodes.Count; kk++)
                                {
                                    if (infos[kk] != null)
                                    {
                                        statusCodes[kk] = new StatusCode(statusCodes[kk], infos[kk], responseHeader.StringTable);
                                    }
                                }
                            }

                            // free the diagnostic infos.
                            operandResults[jj].OperandDiagnosticInfos = null;
                        }
                    }

                    // Element diagnostics are dropped even when the counts did not match and
                    // nothing was merged.
                    filterResult.ElementDiagnosticInfos = null;
                }

                // The results are stored on the operation before OperationCompleted is called,
                // because a waiting End call reads them as soon as completion is signalled.
                operation.ValidationResult = new QueryValidationResult() { Results = results, FilterResult = filterResult };
                operation.ContinuationPoint = continuationPoint;
                operation.DataSets = dataSets;

                // indicate completion.
                operation.OperationCompleted();
                return;
            }
            catch (Exception e)
            {
                // fault the operation.
                operation.Fault(e);
                return;
            }
            finally
            {
                // Runs on every exit, including the abandoned and faulted returns.
                TraceClientModule.ProgramFlow("<= Session.OnQueryComplete");
            }
        }
        #endregion

        #region QueryNext Methods
        /// <summary>
        /// Blocking form of QueryNext. It starts the request and immediately waits in EndQueryNext,
        /// so the calling thread is held until OnQueryNextComplete completes or fails the
        /// operation.
        /// </summary>
        public List<QueryDataSet> QueryNext(byte[] continuationPoint, bool releaseContinuationPoint, RequestSettings settings, out byte[] revisedContinuationPoint)
        {
            // No callback or user data is passed, because the result is consumed only by the
            // EndQueryNext call that follows.
            var ar = BeginQueryNext(continuationPoint, releaseContinuationPoint, settings, null, null);
            return EndQueryNext(ar, out revisedContinuationPoint);
        }

        /// <summary>
        /// Begins an asynchronous QueryNext operation
        /// </summary>
        /// <returns>The async result.</returns>
        public IAsyncResult BeginQueryNext(
            byte[] continuationPoint,
            bool releaseContinuationPoint,
            RequestSettings settings,
            AsyncCallback callback,
            Object userData)
        {
            TraceClientModule.InterfaceCall("=> Session.BeginQueryNext(SessionId={0})", m_sessionId);

            try
            {
                // The state check runs before any header or operation is built. If it throws,
                // nothing is sent, and the exception reaches the caller because this try has no
                // catch.
                CheckSessionState(State.Connected);

                var requestHeader = GetRequestHeader(settings);

                // The operation captures the current m_session. OnQueryNextComplete compares it
                // with m_session later to detect a reconnect in between. Null settings fall back
                // to DefaultRequestSettings, and the wait timeout comes from the header's
                // TimeoutHint.
                QueryAsyncResult operation = new QueryAsyncResult(callback, userData, (int)requestHeader.TimeoutHint)
                {
                    Session = m_session,
                    RequestSettings = (settings == null) ? DefaultRequestSettings : settings
                };

                // Begin the operation.
                operation.Session.BeginQueryNext(
                    requestHeader,
                    releaseContinuationPoint,
                    continuationPoint,
                    OnQueryNextComplete,
                    operation);

                // The returned object is what EndQueryNext expects. Any other IAsyncResult makes
                // the cast there throw.
                return operation;
            }
            finally
            {
                TraceClientModule.InterfaceCall("<= Session.BeginQueryNext");
            }
        }

        /// <summary>
        /// Finishes an asynchronous QueryNext operation.
        /// </summary>
        /// <param name="result">The async result.</param>
        /// <param name="revisedContinuationPoint">The revised continuation point.</param>
        public List<QueryDataSet> EndQueryNext(IAsyncResult result, out byte[] revisedContinuationPoint)
        {
            TraceClientModule.InterfaceCall("=> Session.EndQueryNext(SessionId={0})", m_sessionId);

            try
            {
                // wait for completion.
                AsyncResultBase.WaitForComplete(result);

                // WaitForComplete has returned, so OnQueryNextComplete has already stored
                // ContinuationPoint and DataSets on the operation.
                QueryAsyncResult operation = (QueryAsyncResult)result;

                // get the revised continuation point.
                revisedContinuationPoint = operation.ContinuationPoint;

                // return data sets.
                return operation.DataSets;
            }
            finally
            {
                TraceClientModule.InterfaceCall("<= Session.EndQueryNext");
            }
        }
        #endregion

        #region Private Methods
        /// <summary>
        /// Handles a queryNext complete event.
        /// </summary>
        private void OnQueryNextComplete(IAsyncResult result)
        {
            // Callback for a QueryNext request. It works like OnQueryComplete, but there are no
            // diagnostics to merge: only the data sets and the revised continuation point are
            // stored.
            TraceClientModule.ProgramFlow("=> Session.OnQueryNextComplete(SessionId={0})", m_sessionId);

            // get the async result.
            QueryAsyncResult operation = (QueryAsyncResult)result.AsyncState;

            try
            {
                // call end.
                QueryDataSetCollection dataSets = null;
                byte[] continuationPoint = null;

                // The call is ended on the channel captured at Begin time, not on m_session, so
                // the right channel finishes it even after a reconnect.
                operation.Session.EndQueryNext(result, out dataSets, out continuationPoint);

                // check if operation was cancelled.
                if (!ReferenceEquals(operation.Session, m_session))
                {
                    operation.Fault(StatusCodes.BadOperationAbandoned);
                    return;
                }

                // Both values are set before completion is signalled, for the same reason as in
                // OnQueryComplete.
                operation.ContinuationPoint = continuationPoint;
                operation.DataSets          = dataSets;

                // indicate completion.
                operation.OperationCompleted();
                return;
            }
            catch (Exception e)
            {
                // fault the operation.
                operation.Fault(e);
                return;
            }
            finally
            {
                TraceClientModule.ProgramFlow("<= Session.OnQueryNextComplete");
            }
        }

        /// <summary>
        /// Begins a reconnect.
        /// </summary>
        private void BeginReconnect(ConnectAsyncResult result)
        {
            // Starts one reconnect attempt for the given request. It drops the old channel, marks
            // subscriptions as transferring, and then either begins endpoint discovery (continuing
            // in OnGetEndpointsComplete) or creates a session directly (continuing in
            // OnCreateSessionComplete).
            if (TraceClientModule.IncludeProgramFlow)
            {
                TraceClientModule.ProgramFlow("=> Session.BeginReconnect(ConnectCounter={0}, SessionId={1})", result.ConnectCounter, m_sessionId);
            }

            try
            {
                // Under the lock, the old channel is disposed and cleared so that any in-flight
                // completion sees a different m_session and abandons its result. Pending publish
                // requests are emptied along with it, and this request is registered so that
                // OnReconnectCycle can skip ticks for other requests.
                lock (m_lock)
                {
                    // delete the session.
                    if (m_session != null)
                    {
                        m_session.Dispose();
                        m_session = null;
                    }

                    // clear any pending requests.
                    m_publishRequests.Clear();
                    m_publishQueue.Clear();

                    m_currentReconnectRequest = result;
                }

                // Teardown happens before this state check, so the old channel is released even
                // when the session is shutting down; only the new-connection work is skipped.
                if (m_state == State.Disposed || m_state == State.Inactive || m_state == State.Disconnecting)
                {
                    return;
                }

                // update the subscription status.
                lock (m_lock)
                {
                    // Every subscription is marked Transferring with BadSessionClosed while no
                    // session exists.
                    foreach (var subscription in m_subscriptions.Values)
                    {
                        subscription.UpdateStatus(SubscriptionConnectionStatus.Transferring, StatusCodes.BadSessionClosed);
                    }
                }

                // initialize request header.
                var requestHeader = GetRequestHeader(result.RequestSettings);

                // check if discovery is required.
                if (result.Endpoint == null || String.IsNullOrEmpty(result.Endpoint.TransportProfileUri) || (result is ReconnectAsyncResult rar && rar.ServerCertificateUpdateRequired))
                {
                    // Discovery is needed when no endpoint is known, no transport profile is set,
                    // or a ReconnectAsyncResult asks for a server certificate update.
                    // OnReconnectCycle clears Endpoint when its SecurityPolicyUri is null, which
                    // also leads here. The discovery client is kept on the result and the method
                    // returns; the attempt continues in OnGetEndpointsComplete.
                    result.Discovery = DiscoveryClient.Create(
                        Application,
                        null,
                        GetDiscoveryUrlFromUrl(result.EndpointUrl, result.TransportProfileUri),
                        result.TransportProfileUri,
                        m_threadPool,
                        m_connectionGroup,
                        (int)requestHeader.TimeoutHint);

                    // The locale list is copied from PreferredLocales or passed as an empty
                    // collection, never as null.
                    result.Discovery.BeginGetEndpoints(
                        requestHeader,
                        result.EndpointUrl.ToString(),
                        (PreferredLocales != null) ? new StringCollection(PreferredLocales) : new StringCollection(),
                        new StringCollection(),
                        OnGetEndpointsComplete,
                        result);

                    return;
                }

                // check discovery not required.
                result.Session = SessionClient.Create(
                    Application,
                    result.Endpoint,
                    GetEndpointConfiguration(result.RequestSettings),
                    m_threadPool,
                    m_connectionGroup,
                    (int)requestHeader.TimeoutHint);

                // A fresh 32-byte nonce is stored on the result, which travels as the callback
                // state, so later steps of this attempt can read it.
                result.ClientNonce = SecurityUtils.GetNonce(32);

                // allocate application description.
                ApplicationDescription clientDescription = GetApplicationDescription();
                // This check runs before anything is sent, so an exception from it goes through
                // the same catch as any other failure. After it, EndpointDescription is set to
                // this endpoint, so the next GetEndpointForReconnect starts from it. A
                // SessionTimeout of 0 is sent as 300000 ms.
                ApplicationLicenseManager.CheckProductUri(clientDescription);

                if (TraceClientModule.IncludeData)
                {
                    var block = TraceClientModule.StartDataBlock();
                    TraceClientModule.Data(block, "Creating new Session {");
                    TraceEndpoint(block, result.Endpoint, "Endpoint");
                    TraceClientModule.Data(block, "}");
                    TraceClientModule.EndDataBlock(block);
                }

                // remember the endpoint.
                EndpointDescription = result.Endpoint;

                // establish a new session.
                result.Session.BeginCreateSession(
                    requestHeader,
                    clientDescription,
                    result.Endpoint.Server.ApplicationUri,
                    result.Endpoint.EndpointUrl,
                    SessionName,
                    result.ClientNonce,
                    (Application.ApplicationCertificate != null) ? Application.ApplicationCertificate.GetRawData(false) : null,
                    (SessionTimeout != 0) ? SessionTimeout : 300000,
                    (uint)result.Session.EndpointConfiguration.MaxMessageSize,
                    OnCreateSessionComplete,
                    result);
            }
            catch (Exception e)
            {
                // The pending request is cleared only if it is still this one, so a registration
                // made by a newer attempt is not erased.
                lock (m_lock)
                {
                    if (m_currentReconnectRequest == result)
                    {
                        m_currentReconnectRequest = null;
                    }
                }

                // OnReconnectCycle increments m_connectCounter for every attempt, so a lower
                // counter means a newer attempt exists. For example, counter 4 against a current
                // value of 5 fails this result without logging or retry.
                if (result.ConnectCounter < m_connectCounter)
                {
                    result.Fault(e);
                    return;
                }

                TraceClientModule.Error(e, "Error during BeginReconnect.");

                // The result is failed only when ReconnectRequired returns false; otherwise it is
                // left pending.
                if (!ReconnectRequired(e, result))
                {
                    result.Fault(e);
                }
            }
            finally
            {
                if (TraceClientModule.IncludeProgramFlow)
                {
                    TraceClientModule.ProgramFlow("<= Session.BeginReconnect");
                }
            }
        }

        /// <summary>
        /// Handles a connect complete event.
        /// </summary>
        private void OnReconnectComplete(IAsyncResult result)
        {
            // Completion callback given to each ReconnectAsyncResult built in OnReconnectCycle. It
            // runs when the attempt finishes, reports the connection status and, once connected,
            // restarts subscription transfer.
            if (TraceClientModule.IncludeProgramFlow)
            {
                TraceClientModule.ProgramFlow("=> Session.OnReconnectComplete(SessionId={0})", m_sessionId);
            }

            try
            {
                // get the async result.
                ConnectAsyncResult operation = (ConnectAsyncResult)result;

                TraceClientModule.Info("Reconnect completed for ({0}) ConnectCounter={1}", operation.EndpointUrl, operation.ConnectCounter);

                // wait for completion.
                try
                {
                    // A TimeoutException is ignored, and processing continues to the state check
                    // below. Any other error marks the session Disconnected, raises a status event
                    // and is rethrown.
                    AsyncResultBase.WaitForComplete(result);
                }
                catch (TimeoutException)
                {
                }
                catch (Exception e)
                {
                    // log the error.
                    TraceClientModule.Error(e, "Error during EndConnect during Reconnect.");

                    // update the connection state.
                    ChangeSessionState(State.Disconnected);

                    // report the status code of the failure.
                    var statusException = e as StatusException;
                    // A StatusException contributes its own code; any other exception type is
                    // reported as BadCommunicationError.
                    RaiseConnectionStatusUpdateEvent(ServerConnectionStatus.Disconnected, statusException?.StatusCode ?? StatusCodes.BadCommunicationError);

                    TraceClientModule.Info("CONNECTION STATUS CHANGED: Disconnected");

                    // The rethrow reaches the outer catch, which only logs it, so nothing leaves
                    // the callback.
                    throw;
                }

                // check if client has been reconnected.
                if (m_state == State.Connected)
                {
                    // Clearing the pending request lets the next OnReconnectCycle tick proceed
                    // with whatever data it carries.
                    lock (m_lock)
                    {
                        if (m_currentReconnectRequest != null)
                        {
                            m_currentReconnectRequest = null;
                        }
                    }

                    RaiseConnectionStatusUpdateEvent(ServerConnectionStatus.SessionAutomaticallyRecreated, StatusCodes.Good);
                    TraceClientModule.Info("CONNECTION STATUS CHANGED: SessionAutomaticallyRecreated (ReconnectComplete)");

                    // The subscriptions captured when the request was built are transferred to the
                    // new session. The cast holds for results built in OnReconnectCycle with this
                    // callback, which are all ReconnectAsyncResult instances.
                    if (operation.Subscriptions != null && operation.Subscriptions.Count > 0)
                    {
                        // recreate subscriptions.
                        BeginInternalTransferSubscriptions(
                            operation.RequestSettings,
                            operation.Subscriptions,
                            ((ReconnectAsyncResult)operation).NamespaceUris);
                    }
                }
            }
            catch (Exception e)
            {
                TraceClientModule.Error("{0} during Reconnect. '{1}'.", e.GetType(), e.Message);
            }
            finally
            {
                if (TraceClientModule.IncludeProgramFlow)
                {
                    TraceClientModule.ProgramFlow("<= Session.OnReconnectComplete");
                }
            }
        }

        /// <summary>
        /// Schedules the next reconnect attempt.
        /// </summary>
        private void BeginReconnectCycle(IAsyncResult result, bool immediate, bool clearChannelsOnReverseConnect = false)
        {
            // Puts the session into a reconnecting state and starts a periodic timer that calls
            // OnReconnectCycle with result as its state on every tick.
            if (TraceClientModule.IncludeProgramFlow)
            {
                TraceClientModule.ProgramFlow("=> Session.BeginReconnectCycle(SessionId={0})", m_sessionId);
            }

            try
            {
                // Reverse-connect channels are dropped only when the caller asks for it and
                // reverse connect is enabled.
                if (clearChannelsOnReverseConnect && IsReverseConnectEnabled)
                {
                    var connectionGroup = ReverseConnectManager.GetConnectionGroup(ClientListeningUrl);
                    connectionGroup.Clear();
                }

                lock (m_lock)
                {
                    // A non-null authentication token means the existing session may be
                    // reactivated; without one, a new session is needed. OnReconnectCycle makes
                    // the same choice.
                    if (!NodeId.IsNull(m_authenticationToken))
                    {
                        ChangeSessionState(State.Reactivating);
                    }
                    else
                    {
                        ChangeSessionState(State.Reconnecting);
                    }

                    // While a cycle callback is running, the state is still updated but the timer
                    // is not replaced.
                    if (m_onReconnectCycleInProgress)
                    {
                        return;
                    }

                    // The old timer is disposed first so that only one timer drives attempts.
                    // OnReconnectCycle treats a null m_reconnectTimer as stopped.
                    if (m_reconnectTimer != null)
                    {
                        m_reconnectTimer.Dispose();
                        m_reconnectTimer = null;
                    }

                    m_watchdogsFailedCount = 0;
                    m_watchdogReadPending = false;

                    uint delay = immediate ? 0 : ReconnectDelay;

                    // With ReconnectDelay 5000, an immediate cycle fires at 0, 5000, 10000 ms and
                    // so on; otherwise the first tick comes at 5000 ms. The timer keeps firing
                    // until it is disposed.
                    m_reconnectTimer = new Timer(OnReconnectCycle, result, delay, ReconnectDelay);
                    TraceClientModule.Info($"SESSION ({SessionName}) Reconnecting in {delay} milliseconds");
                }
            }
            finally
            {
                if (TraceClientModule.IncludeProgramFlow)
                {
                    TraceClientModule.ProgramFlow("<= Session.BeginReconnectCycle");
                }
            }
        }

        /// <summary>
        /// Returns the endpoint used to establish the session on reconnect.
        /// </summary>
        /// <param name="endpointUrl">The endpoint URL.</param>
        /// <returns>The endpoint used for the reconnect attempt.</returns>
        /// <remarks>
        /// Returns a new endpoint adjusted based on client-side configuration.
        /// </remarks>
        private EndpointDescription GetEndpointForReconnect(Uri endpointUrl)
        {
            // Works on a clone so that changing EndpointUrl leaves the stored EndpointDescription
            // untouched. With no stored endpoint, it starts from an empty description.
            EndpointDescription endpoint = null;

            // copy the known endpoint.
            if (EndpointDescription != null)
            {
                endpoint = (EndpointDescription)EndpointDescription.Clone();
            }
            else
            {
                endpoint = new EndpointDescription();
            }

            // use the specified url.
            if (endpointUrl != null)
            {
                // An explicit URL overrides the one from the stored endpoint.
                endpoint.EndpointUrl = endpointUrl.ToString();
            }

            // check if client has configured an alternate endpoint urls
            if (AlternativeEndpointUrls != null && AlternativeEndpointUrls.Count > 0)
            {
                // Rotates through AlternativeEndpointUrls. The result is the first well-formed,
                // same-scheme entry after the one that matches the current URL, wrapping to the
                // first eligible entry. With [A, B, C]: current B gives C, current C gives A, and
                // a URL not in the list gives A.
                bool wasLastEndpointUrl = false;
                string firstEndpointUrl = null;

                // scan for a alternative in the same scheme as the connection url.
                foreach (var alternateUrl in AlternativeEndpointUrls)
                {
                    // check for invalid url.
                    if (!Uri.IsWellFormedUriString(alternateUrl, UriKind.Absolute))
                    {
                        TraceClientModule.Warning("Ignoring invalid AlternativeEndpointUrl={0}", alternateUrl);
                        continue;
                    }

                    var alternateEndpointUrl = new Uri(alternateUrl);

                    // check for mismatched url.
                    if (endpointUrl != null && alternateEndpointUrl.Scheme != endpointUrl.Scheme)
                    {
                        TraceClientModule.Warning("Ignoring AlternativeEndpointUrl={0} due to scheme mismatch.", alternateUrl);
                        continue;
                    }

                    if (firstEndpointUrl == null)
                    {
                        firstEndpointUrl = alternateUrl;
                    }

                    // check if the alternate in the list after the last url.
                    if (wasLastEndpointUrl)
                    {
                        firstEndpointUrl = alternateUrl;
                        break;
                    }

                    // check if it is the last url used.
                    if (String.Compare(alternateUrl, endpoint.EndpointUrl, StringComparison.OrdinalIgnoreCase) == 0)
                    {
                        wasLastEndpointUrl = true;
                    }
                }

                // update url found.
                if (firstEndpointUrl != null)
                {
                    // If no entry was eligible, the URL stays as set above.
                    endpoint.EndpointUrl = firstEndpointUrl;
                }
            }

            return endpoint;
        }

        /// <summary>
        /// Called when the reconnect cycle should begin.
        /// </summary>
        private void OnReconnectCycle(object data)
        {
            // Timer callback for the reconnect cycle. The in-progress flag, checked under the
            // lock, makes a tick that overlaps a running one return, and a null timer means the
            // cycle was stopped.
            lock (m_lock)
            {
                if (m_onReconnectCycleInProgress)
                {
                    return;
                }

                // check if disposed.
                if (m_reconnectTimer == null)
                {
                    if (TraceClientModule.IncludeInfo)
                    {
                        TraceClientModule.Info("ReconnectTimer disposed");
                    }

                    return;
                }

                // The flag is set before the lock is released and reset in the finally block. The
                // two returns above happen before the try, so they leave it untouched.
                m_onReconnectCycleInProgress = true;
            }

            if (TraceClientModule.IncludeProgramFlow)
            {
                TraceClientModule.ProgramFlow("=> Session.OnReconnectCycle(SessionId={0})", m_sessionId);
            }

            try
            {
                AsyncResultBase result = null;
                bool reactivate = false;

                lock (m_lock)
                {
                    // check if shut down.
                    if (m_state == State.Inactive || m_state == State.Disconnecting)
                    {
                        return;
                    }

                    // check if disposed.
                    if (m_state == State.Disposed)
                    {
                        return;
                    }

                    // When a reconnect started by BeginReconnect is still registered and this tick
                    // carries a different request, the tick waits. A null tick state or no
                    // registered request lets it proceed.
                    if (m_currentReconnectRequest != null && data != null && !ReferenceEquals(m_currentReconnectRequest, data))
                    {
                        if (TraceClientModule.IncludeProgramFlow)
                        {
                            TraceClientModule.ProgramFlow("Waiting for a previous Reconnect/Reactivate to complete.");
                        }

                        return;
                    }

                    // check if reactivate attempt.
                    if (!NodeId.IsNull(m_authenticationToken))
                    {
                        // Reactivation reuses the existing session. The header carries the held
                        // authentication token, and the request copies the session id, server
                        // nonce and certificates.
                        var requestHeader = GetRequestHeader(null);
                        requestHeader.AuthenticationToken = m_authenticationToken;

                        #region Reactivate
                        // Interlocked.Increment gives every attempt a new, larger counter, which
                        // BeginReconnect's catch uses to recognize stale attempts. The operation
                        // timeout comes from ReconnectTimeout.
                        result = new ReactivateAsyncResult(OnReactivateComplete, null, (int)requestHeader.TimeoutHint)
                        {
                            Endpoint = EndpointDescription,
                            SessionId = m_sessionId,
                            AuthenticationToken = m_authenticationToken,
                            ServerNonce = m_serverNonce,
                            ServerCertificate = m_serverCertificate,
                            ServerCertificateChain = m_serverCertificateChain,
                            ConnectCounter = Interlocked.Increment(ref m_connectCounter),
                            RequestSettings = new RequestSettings()
                            {
                                DiagnosticsMasks = DefaultRequestSettings.DiagnosticsMasks,
                                MaxOperationsPerRequest = DefaultRequestSettings.MaxOperationsPerRequest,
                                OperationTimeout = (int)ReconnectTimeout
                            }
                        };
                        #endregion
                        reactivate = true;
                    }
                    else
                    {
                        // A completed ConnectAsyncResult is replaced by a new ReconnectAsyncResult
                        // built from its settings. One still running is reused, with only its
                        // endpoint refreshed.
                        if (data is ConnectAsyncResult caresult)
                        {
                            if (caresult.IsCompleted)
                            {
                                var endpoint = GetEndpointForReconnect(caresult.EndpointUrl);

                                var newResult = new ReconnectAsyncResult(OnReconnectComplete, null, caresult.RequestSettings.OperationTimeout)
                                {
                                    Endpoint = endpoint,
                                    UseSecurity = caresult.UseSecurity,
                                    RetryInitialConnect = caresult.RetryInitialConnect,
                                    RequestSettings = caresult.RequestSettings,
                                    ServerCertificate = m_serverCertificate,
                                    ServerCertificateChain = m_serverCertificateChain,
                                    Subscriptions = caresult.Subscriptions,
                                    NamespaceUris = m_currentNamespaceTable,
                                    ValidateEndpoints = caresult.ValidateEndpoints,
                                    ReceivedEndpointsForValidation = caresult.ReceivedEndpointsForValidation
                                };

                                // A certificate carried in the chosen endpoint takes precedence
                                // over the stored server certificate.
                                if (endpoint.ServerCertificate != null)
                                {
                                    newResult.ServerCertificate = SecurityUtils.LoadCertificate(endpoint.ServerCertificate, false);
                                    newResult.ServerCertificateChain = SecurityUtils.LoadCertificateChain(endpoint.ServerCertificate);
                                }

                                // The copied settings are replaced by reconnect settings that use
                                // ReconnectTimeout. The operation's own wait timeout was already
                                // taken from the original settings at construction.
                                newResult.RequestSettings = new RequestSettings()
                                {
                                    DiagnosticsMasks = DefaultRequestSettings.DiagnosticsMasks,
                                    MaxOperationsPerRequest = DefaultRequestSettings.MaxOperationsPerRequest,
                                    OperationTimeout = (int)ReconnectTimeout
                                };

                                // The certificate-update flag is carried forward so that
                                // BeginReconnect again takes the discovery path.
                                if (caresult is ReconnectAsyncResult reconnectAsyncResult)
                                {
                                    newResult.ServerCertificateUpdateRequired = reconnectAsyncResult.ServerCertificateUpdateRequired;
                                }

                                caresult = newResult;
                            }
                            // update endpoint.
                            else
                            {
                                caresult.Endpoint = GetEndpointForReconnect(caresult.EndpointUrl);
                            }
                        }
                        else
                        {
                            // With no ConnectAsyncResult (null state or a ReactivateAsyncResult),
                            // the request is built from the current endpoint and alternatives. A
                            // certificate-update flag is taken from a reactivate result.
                            var requestHeader = GetRequestHeader(DefaultRequestSettings);
                            var endpoint = GetEndpointForReconnect(null);

                            caresult = new ReconnectAsyncResult(OnReconnectComplete, null, (int)requestHeader.TimeoutHint)
                            {
                                Endpoint = endpoint,
                                RequestSettings = DefaultRequestSettings,
                                ServerCertificate = m_serverCertificate,
                                ServerCertificateChain = m_serverCertificateChain,
                                NamespaceUris = m_currentNamespaceTable,
                                ServerCertificateUpdateRequired = (data is ReactivateAsyncResult reactivateAsyncResult) ? reactivateAsyncResult.ServerCertificateUpdateReqired : false
                            };

                            if (endpoint?.ServerCertificate != null)
                            {
                                caresult.ServerCertificate = SecurityUtils.LoadCertificate(endpoint.ServerCertificate, false);
                                caresult.ServerCertificateChain = SecurityUtils.LoadCertificateChain(endpoint.ServerCertificate);
                            }

                            // m_lock is already held here; Monitor locks are re-entrant, so this
                            // nested lock does not block. The subscription list is a snapshot
                            // taken at this point.
                            lock (m_lock)
                            {
                                caresult.Subscriptions = new List<Subscription>(m_subscriptions.Values);
                            }

                            caresult.RequestSettings = new RequestSettings()
                            {
                                DiagnosticsMasks = DefaultRequestSettings.DiagnosticsMasks,
                                MaxOperationsPerRequest = DefaultRequestSettings.MaxOperationsPerRequest,
                                OperationTimeout = (int)ReconnectTimeout
                            };
                        }

                        // Every reconnect request gets a fresh counter, including a reused one
                        // that has not completed.
                        caresult.ConnectCounter = Interlocked.Increment(ref m_connectCounter);

                        // update url.
                        if (caresult.Endpoint != null)
                        {
                            // EndpointUrl is rebuilt from the endpoint. A URL that is not absolute
                            // makes the Uri constructor throw, which the catch below logs.
                            caresult.EndpointUrl = new Uri(caresult.Endpoint.EndpointUrl);

                            // Clearing Endpoint when it has no security policy makes
                            // BeginReconnect run discovery first.
                            if (caresult.Endpoint.SecurityPolicyUri == null)
                            {
                                caresult.Endpoint = null;
                            }
                        }

                        result = caresult;
                    }
                }

                // The attempt is started outside the lock, so its callbacks can take m_lock
                // without waiting on this method.
                if (reactivate)
                {
                    TraceClientModule.Info("REACTIVATE Starting: {0}", ((ReactivateAsyncResult)result).Endpoint.EndpointUrl);
                    BeginReactivate((ReactivateAsyncResult)result);
                }
                else
                {
                    TraceClientModule.Info("RECONNECT Starting: {0}", ((ConnectAsyncResult)result).EndpointUrl);
                    BeginReconnect((ConnectAsyncResult)result);
                }
            }
            catch (Exception e)
            {
                // Errors are only logged. The timer keeps running, so the next tick tries again.
                TraceClientModule.Error(e, "Unexpected error during reconnect cycle.");
            }
            finally
            {
                // The flag is reset even after the early returns inside the try, so later ticks
                // are not blocked.
                m_onReconnectCycleInProgress = false;

                if (TraceClientModule.IncludeProgramFlow)
                {
                    TraceClientModule.ProgramFlow("<= Session.OnReconnectCycle");
                }
            }
        }
        #endregion
    }
    #endregion
}
