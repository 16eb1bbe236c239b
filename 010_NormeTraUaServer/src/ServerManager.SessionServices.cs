using System;
using System.Collections.Generic;
using System.Linq;
using NormeTra.UaBase;
using NormeTra.UaSchema;
using NormeTra.UaServer.Model;

namespace NormeTra.UaServer
{
    /// <summary>
    /// The Server Manager.
    /// </summary>
    public partial class ServerManager
        : SessionServerBase,
          IServerMethods,
          IServerConfigurationMethods,
          ITraceObjectMethods
    {
        #region GetEndpoints
        /// <summary>
        /// Returns the endpoint descriptions for the current connection.
        /// </summary>
        /// <param name="incoming">The incoming object for the request.</param>
        private void GetEndpoints(IEndpointIncomingRequest incoming)
        {
            var request = (GetEndpointsRequest)incoming.Request;

            #region Trace Code
            if (TraceServerModuleInfo.IncludeInterfaceCall)
            {
                TraceServerModuleInfo.InterfaceCall("=> " + nameof(ServerManager) + "." + nameof(GetEndpoints));
                TraceServerModuleInfo.InterfaceCall("EndpointUrl={0}", request.EndpointUrl);
                TraceServerModuleInfo.InterfaceCall("LocaleIds={0}", new Variant(request.LocaleIds));
                TraceServerModuleInfo.InterfaceCall("ProfileUris={0}", new Variant(request.ProfileUris));
            }
            #endregion

            try
            {
                // get endpoint information.
                EndpointDescriptionCollection endpoints = new EndpointDescriptionCollection();

                // If validation throws, no response is set here; the finally block still writes
                // the exit trace.
                ValidateRequest(request.RequestHeader);

                Uri url = null;

                // A malformed or relative endpoint URL leaves url null instead of failing the
                // request.
                if (Uri.IsWellFormedUriString(request.EndpointUrl, UriKind.Absolute))
                {
                    url = new Uri(request.EndpointUrl);
                }

                ApplicationDescription description = null;

                foreach (EndpointDescription endpoint in Application.Endpoints)
                {
                    // check if the client desires a specific transport.
                    bool match = request.ProfileUris == null || request.ProfileUris.Count == 0;

                    if (!match)
                    {
                        for (int ii = 0; ii < request.ProfileUris.Count; ii++)
                        {
                            if (request.ProfileUris[ii] == endpoint.TransportProfileUri)
                            {
                                match = true;
                                break;
                            }

                            // A request for the plain soaphttp XML profile also matches endpoints
                            // that advertise the combined XML-and-binary profile.
                            if (request.ProfileUris[ii] ==
                                "http://opcfoundation.org/UA-Profile/Transport/soaphttp-wssc-uaxml" &&
                                endpoint.TransportProfileUri ==
                                "http://opcfoundation.org/UA-Profile/Transport/soaphttp-wssc-uaxml-uabinary")
                            {
                                match = true;
                            }

                            if (match)
                            {
                                break;
                            }
                        }
                    }

                    // add the endpoint to list to return.
                    if (match)
                    {
                        // lazily get application description.
                        if (description == null)
                        {
                            description = base.GetApplicationDescription(url, endpoint.Server,
                                TranslationManager.Translate(request.LocaleIds, endpoint.Server.ApplicationName));
                        }

                        endpoints.Add(endpoint);
                    }
                }

                // create the response.
                var header = CreateResponse(request.RequestHeader, StatusCodes.Good);

                var response = new GetEndpointsResponse()
                {
                    Endpoints = endpoints,
                    ResponseHeader = header
                };

                // complete the request.
                incoming.Response = response;
                OnAsyncRequestComplete(incoming, false);
            }

            #region Trace Code
            finally
            {
                if (TraceServerModuleInfo.IncludeInterfaceCall)
                {
                    TraceServerModuleInfo.InterfaceCall("<= " + nameof(ServerManager) + "." + nameof(GetEndpoints));
                }
            }
            #endregion
        }
        #endregion

        #region CreateSession
        /// <summary>
        /// Called by the Server Framework when a new CreateSession request arrives.
        /// </summary>
        /// <param name="channelContext">The channel context.</param>
        /// <param name="requestHeader">The header that accompanies the request.</param>
        /// <param name="clientDescription">Description of the client</param>
        /// <param name="serverUri">The server URI.</param>
        /// <param name="endpointUrl">The endpoint URL.</param>
        /// <param name="sessionName">Name of the session.</param>
        /// <param name="clientNonce">The client nonce.</param>
        /// <param name="clientCertificate">The client certificate.</param>
        /// <param name="requestedSessionTimeout">The timeout in ms for the session.</param>
        /// <param name="maxResponseMessageSize">Max size of the response.</param>
        /// <param name="sessionId">Identifies the session assigned by the server.</param>
        /// <param name="authenticationToken">Identifies the authentication token for the session assigned by the server.</param>
        /// <param name="revisedSessionTimeout">The actual timeout for the session.</param>
        /// <param name="serverNonce">The server nonce.</param>
        /// <param name="serverCertificate">The server certificates.</param>
        /// <param name="serverEndpoints">The server endpoints.</param>
        /// <param name="serverSoftwareCertificates">The server software certificates.</param>
        /// <param name="serverSignature">Contains the ServerCertificate provided by the client appended by its ClientNonce.</param>
        /// <param name="maxRequestMessageSize">Reports the maximum request message size passed in the maxResponseMessageSize parameter of the request handed to the server application.</param>
        /// <returns>
        /// Any response header.
        /// </returns>
        public override ResponseHeader CreateSession(
            SecureChannelContext channelContext,
            RequestHeader requestHeader,
            ApplicationDescription clientDescription,
            string serverUri,
            string endpointUrl,
            string sessionName,
            byte[] clientNonce,
            byte[] clientCertificate,
            double requestedSessionTimeout,
            uint maxResponseMessageSize,
            out NodeId sessionId,
            out NodeId authenticationToken,
            out double revisedSessionTimeout,
            out byte[] serverNonce,
            out byte[] serverCertificate,
            out EndpointDescriptionCollection serverEndpoints,
            out SignedSoftwareCertificateCollection serverSoftwareCertificates,
            out SignatureData serverSignature,
            out uint maxRequestMessageSize)
        {
            #region Trace Code
            if (TraceServerModuleInfo.IncludeInterfaceCall)
            {
                TraceServerModuleInfo.InterfaceCall("=> " + nameof(ServerManager) + "." + nameof(CreateSession));
                TraceServerModuleInfo.InterfaceCall("ClientDescription={0}", clientDescription?.ApplicationName);
                TraceServerModuleInfo.InterfaceCall("SessionName={0}", sessionName);
            }
            #endregion

            // Every out parameter is set before the try, because the catch path returns an error
            // header without touching them. A rejected session therefore reports these initial
            // values.
            sessionId = NodeId.Null;
            authenticationToken = null;
            revisedSessionTimeout = 0;
            serverNonce = null;
            serverCertificate = null;
            serverEndpoints = null;
            serverSoftwareCertificates = null;
            serverSignature = null;
            maxRequestMessageSize = (uint)MessageContext.MaxMessageSize;

            // create context.
            var context = CreateRequestContext(
                requestHeader,
                null,
                ServiceType.CreateSession,
                channelContext);

            Uri url = null;

            // A malformed endpoint URL leaves url null, but the raw string is still handed to
            // SessionManager.
            if (Uri.IsWellFormedUriString(endpointUrl, UriKind.Absolute))
            {
                url = new Uri(endpointUrl);
            }
            
            try
            {
                // check for a valid server URI - must be NULL or the URI returned by the server.
                if (!String.IsNullOrEmpty(serverUri))
                {
                    if (serverUri != Application.ApplicationUri)
                    {
                        throw new StatusException(StatusCodes.BadServerUriInvalid);
                    }
                }

                // use endpoint configuration to decide how to verify client certificates.
                EndpointConfiguration configuration = null;

                if (context.ChannelContext.EndpointDescription != null)
                {
                    // If UserData is not an EndpointConfiguration, the application-wide
                    // certificate and validator are used instead.
                    configuration = context.ChannelContext.EndpointDescription.UserData as EndpointConfiguration;
                }

                // get server certificate.
                ICertificate serverCertificateObject = Application.ApplicationCertificate;

                if (configuration != null)
                {
                    serverCertificateObject = configuration.Certificate;
                }

                // check the application certificate.
                ICertificate clientCertificateObject = null;

                if (clientCertificate != null && clientCertificate.Length > 0)
                {
                    clientCertificateObject = SecurityUtils.LoadCertificate(clientCertificate, true);

                    // verify that the same certificate was used when the secure channel was created.
                    if (context.SecurityPolicyUri != Profiles.SecurityPolicy_None)
                    {
                        // The certificate in the request must match the one used to open the
                        // secure channel. Any difference is rejected before the validator is
                        // consulted.
                        if (!TypeUtils.IsEqual(
                            context.ChannelContext.ClientCertificate.GetRawData(false),
                            clientCertificateObject.GetRawData(false)))
                        {
                            throw new StatusException(StatusCodes.BadCertificateInvalid);
                        }

                        var validator = Application.CertificateValidator;

                        if (configuration != null)
                        {
                            validator = configuration.CertificateValidator;
                        }

                        try
                        {
                            validator.Validate(
                                clientCertificateObject,
                                clientDescription?.ApplicationUri ?? "",
                                null
                            );
                        }
                        catch (StatusException e)
                        {
                            // Maps an untrusted certificate or a rejected security policy to SecurityChecksFailed,
                            // all other errors remain unchanged.
                            switch (e.StatusCode.Code)
                            {
                                case StatusCodes.BadCertificateUntrusted:
                                case StatusCodes.BadSecurityPolicyRejected:
                                    throw new StatusException(StatusCodes.BadSecurityChecksFailed);
                                default:
                                    throw;
                            }
                        }
                    }
                }

                // A null nonce skips the length check entirely; only a non-null nonce that is too
                // short is rejected. For example, with MinNonceLength at 32, a 16-byte nonce gives
                // BadNonceInvalid.
                if (clientNonce != null)
                {
                    if (!m_sessionLimits.DisableNonceLengthCheck && clientNonce.Length < m_sessionLimits.MinNonceLength)
                    {
                        throw new StatusException(StatusCodes.BadNonceInvalid);
                    }
                }

                // create session.
                Session session = SessionManager.CreateSession(
                    context,
                    serverCertificateObject,
                    sessionName,
                    clientNonce,
                    clientDescription,
                    endpointUrl,
                    clientCertificateObject,
                    requestedSessionTimeout,
                    maxResponseMessageSize,
                    out sessionId,
                    out authenticationToken,
                    out serverNonce,
                    out revisedSessionTimeout);

                lock (m_lock)
                {
                    // return the server certificate the endpoint was created with.
                    if (serverCertificateObject != null)
                    {
                        // The certificate bytes stored on the channel's endpoint description take
                        // precedence over the loaded certificate. serverCertificate stays null
                        // when there is no server certificate object.
                        if (context.ChannelContext.EndpointDescription != null)
                        {
                            serverCertificate = context.ChannelContext.EndpointDescription.ServerCertificate;
                        }
                        else
                        {
                            serverCertificate = serverCertificateObject.GetRawData(false);
                        }
                    }

                    // set the endpoints.
                    serverEndpoints = base.GetEndpointDescriptions(url, null);

                    // not using software certificates
                    serverSoftwareCertificates = new SignedSoftwareCertificateCollection();

                    // calculate the signature.
                    serverSignature = null;

                    // A signature is produced only when the application certificate, a client
                    // certificate and a client nonce are all present. In every other case
                    // serverSignature stays null.
                    if (Application.ApplicationCertificate != null)
                    {
                        if (clientCertificateObject != null)
                        {
                            if (clientNonce != null)
                            {
                                // It is published, but not in the part 4, the client's certificate is not part of the data hashed,
                                // or need to be used the exchanged certificate from the binary chanel.

                                // Seems to not be shared by all the OPC Foundation members, so keeping both imlementation as a workaround
                                byte[] dataToSign;
                                // The flag chooses between the raw data of the loaded certificate
                                // and the bytes exactly as the client sent them. When these
                                // differ, the client must hash the same choice or it will reject
                                // the server signature.
                                if (!m_settings.DisableUseLeafCertificateOnlyForSignature)
                                {
                                    dataToSign = SecurityUtils.Concat(clientCertificateObject.GetRawData(false), clientNonce);
                                }
                                else
                                {
                                    dataToSign = SecurityUtils.Concat(clientCertificate, clientNonce);
                                }
                                serverSignature = SecurityUtils.Sign(
                                                    SecurityProvider,
                                                    context.SecurityPolicyUri,
                                                    serverCertificateObject,
                                                    dataToSign);
                            }
                        }
                    }
                }

                // SessionOpened catches and logs its own exceptions, so a failure there never
                // reaches the catch below and never counts as a rejected session.
                // CurrentSessionCount only grows once SessionManager has created the session.
                SessionOpened(session);

                // set the permissions 
                session.SetDisgnosticNodesPermissions();

                return OnRequestComplete(context);
            }
            catch (Exception e)
            {
                // Every failure counts as a rejected session, and security errors are counted a
                // second time. The error is returned as a header rather than thrown.
                ResponseHeader responseHeader;
                lock (m_diagnostics)
                {
                    m_diagnostics.ServerDiagnosticsSummary.RejectedSessionCount++;

                    if (IsSecurityError(e))
                    {
                        m_diagnostics.ServerDiagnosticsSummary.SecurityRejectedSessionCount++;
                    }
                }
                responseHeader = OnRequestError(context, e);

                TraceServerModuleInfo.Warning("CREATE SESSION: {0}", responseHeader.ServiceResult.ToString(true));
                return responseHeader;
            }
            #region Trace Code
            finally
            {
                if (TraceServerModuleInfo.IncludeInterfaceCall)
                {
                    TraceServerModuleInfo.InterfaceCall("<= " + nameof(ServerManager) + "." + nameof(CreateSession));
                }
            }
            #endregion
        }
        #endregion

        #region ActivateSession
        private void BeginActivateSession(RequestContext context)
        {
            var request = (ActivateSessionRequest)context.Incoming.Request;

            #region Trace Code
            if (TraceServerModuleInfo.IncludeInterfaceCall)
            {
                TraceServerModuleInfo.InterfaceCall("=> " + nameof(ServerManager) + "." + nameof(BeginActivateSession));
                TraceServerModuleInfo.InterfaceCall("UserIdentityToken={0}", new Variant(request.UserIdentityToken));
            }
            #endregion

            // This stays null under the None policy, so the response then carries no results.
            StatusCodeCollection softwareCertificateResults = null;

            try
            {
                var softwareCertificates = new List<SignedSoftwareCertificate>();
                var securityPolicyUri = context.SecurityPolicyUri;

                // The only time we expect SoftwareCertificate's is if a security policy is in
                //   play. We can save some grief by skipping the certificate validation in other cases.
                if (securityPolicyUri != Profiles.SecurityPolicy_None)
                {
                    softwareCertificateResults = new StatusCodeCollection();

                    foreach (SignedSoftwareCertificate signedCertificate in request.ClientSoftwareCertificates)
                    {
                        softwareCertificateResults.Add(StatusCodes.Good);
                    }
                }
                
                // get the configuration.
                EndpointConfiguration configuration = null;

                if (context.ChannelContext.EndpointDescription != null)
                {
                    configuration = context.ChannelContext.EndpointDescription.UserData as EndpointConfiguration;
                }

                byte[] serverNonce;

                bool identityChanged = SessionManager.ActivateSession(
                    context,
                    request.RequestHeader.AuthenticationToken,
                    request.ClientSignature,
                    softwareCertificates,
                    request.UserIdentityToken,
                    request.UserTokenSignature,
                    request.LocaleIds,
                    out serverNonce);

                // SessionActivated logs its own exceptions, so a manager failure does not stop the
                // activation from being answered.
                SessionActivated(context.Session, identityChanged);

                var data =  new ActivateSessionAsyncRequestData()
                {
                    Context = context,
                    Incoming = context.Incoming,
                    Request = request,
                    Results = softwareCertificateResults,
                    ServerNonce = serverNonce
                };

                EndActivateSession(data, false);
            }
            catch (Exception e)
            {
                // Failed activations share RejectedSessionCount with failed creations. Unlike
                // CreateSession, the exception is rethrown to the caller.
                lock (m_diagnostics)
                {
                    m_diagnostics.ServerDiagnosticsSummary.RejectedSessionCount++;

                    if (IsSecurityError(e))
                    {
                        m_diagnostics.ServerDiagnosticsSummary.SecurityRejectedSessionCount++;
                    }
                }
                throw;
            }
            #region Trace Code
            finally
            {
                if (TraceServerModuleInfo.IncludeInterfaceCall)
                {
                    TraceServerModuleInfo.InterfaceCall("<= " + nameof(ServerManager) + "." + nameof(BeginActivateSession));
                }
            }
            #endregion
        }
        #endregion

        #region Session Events
        /// <summary>
        /// Event fired when a new session is created.
        /// </summary>
        /// <param name="session">The session being opened.</param>
        private void SessionOpened(Session session)
        {
            try
            {
                uint sessionScopeId;
                // update diagnostics.
                lock (m_diagnostics)
                {
                    m_diagnostics.ServerDiagnosticsSummary.CurrentSessionCount++;
                    m_diagnostics.ServerDiagnosticsSummary.CumulatedSessionCount++;
                    sessionScopeId = m_diagnostics.ServerDiagnosticsSummary.CumulatedSessionCount;
                    // The scope id is the cumulated count offset by a fixed amount. For example, a
                    // cumulated count of 5 gives 1000005. It is read inside the same lock as the
                    // increment, so two sessions opened at once cannot get the same id.
                    sessionScopeId += 1000000;
                }
                // inform nodemanager about the new session.
                RootNodeManager.SessionOpened(session);

                // inform subscription manager about the new session.
                SubscriptionManager.SessionOpened(session);

                // The scope id is assigned only after both managers have been told about the
                // session. If either one throws, the id is never set.
                session.SessionScopeId = sessionScopeId;
            }
            catch (Exception e)
            {
                TraceStackModuleInfo.Error(e, "Unexpected error raising SessionOpened event.");
            }
        }

        /// <summary>
        /// Event fired when a session is activated.
        /// </summary>
        /// <param name="session">The session being opened.</param>
        /// <param name="identityChanged">if set to <c>true</c> the user identity has been changed.</param>
        private void SessionActivated(Session session, bool identityChanged)
        {
            try
            {
                // inform nodemanager about the session.
                RootNodeManager.SessionActivated(session);

                // inform subscription manager about the session.
                SubscriptionManager.SessionActivated(session, identityChanged);
            }
            catch (Exception e)
            {
                TraceStackModuleInfo.Error(e, "Unexpected error raising SessionActivated event.");
            }
        }
        #endregion

        #region Helper Methods
        /// <summary>
        /// Finishes the asynchronous execution of the activate session service.
        /// </summary>
        private void EndActivateSession(ActivateSessionAsyncRequestData data, bool doNotBlockThread)
        {
            #region Trace Code
            if (TraceServerModuleInfo.IncludeInterfaceCall)
            {
                TraceServerModuleInfo.InterfaceCall("=> " + nameof(ServerManager) + "." + nameof(EndActivateSession));
            }
            #endregion

            try
            {
                // nothing to do if the request was cancelled by the client.
                if (data.Context.OperationStatus == StatusCodes.BadRequestCancelledByClient)
                {
                    return;
                }

                // create the response.
                var response = new ActivateSessionResponse()
                {
                    Results = data.Results,
                    DiagnosticInfos = data.DiagnosticInfos,
                    ServerNonce = data.ServerNonce
                };
                // The session stays activated and the results and nonce are still returned; only
                // the reported service result is replaced.
                if (data.Context.Session.Identity.MustChangePassword)
                {
                    response.ResponseHeader.ServiceResult = 0x00EF0000u;
                }

                // complete the request.
                data.Incoming.Response = response;
                OnAsyncRequestComplete(data.Context, data.Incoming, doNotBlockThread);
            }
            #region Trace Code
            finally
            {
                if (TraceServerModuleInfo.IncludeInterfaceCall)
                {
                    TraceServerModuleInfo.InterfaceCall("<= " + nameof(ServerManager) + "." + nameof(EndActivateSession));
                }
            }
            #endregion
        }

        /// <summary>
        /// Event fired when a new session is closed.
        /// </summary>
        /// <param name="session">The session being closed.</param>
        /// <param name="deleteSubscriptions">if set to <c>true</c> the subscriptions are deleted.</param>
        private void SessionClosed(Session session, bool deleteSubscriptions)
        {
            // The order is node managers, then subscriptions, then the session itself. An
            // exception stops the remaining steps and is only logged.
            try
            {
                // inform nodemanager about the session.
                RootNodeManager.SessionClosed(session);

                // inform subscription manager about the session.
                SubscriptionManager.SessionClosed(session, deleteSubscriptions);

                // close the secure channel session.
                SessionManager.CloseSession(session.Id);
            }
            catch (Exception e)
            {
                TraceStackModuleInfo.Error(e, "Unexpected error raising SessionClosed event.");
            }
        }
        #endregion

        #region CloseSession
        /// <summary>
        /// Called by the Server Framework when a CloseSession request arrives.
        /// </summary>
        /// <param name="channelContext">The channel context.</param>
        /// <param name="requestHeader">The header that accompanies the request.</param>
        /// <param name="deleteSubscriptions">if set to <c>true</c> the subscriptions are deleted.</param>
        /// <returns>
        /// Any response header.
        /// </returns>
        public override ResponseHeader CloseSession(
            SecureChannelContext channelContext,
            RequestHeader requestHeader,
            bool deleteSubscriptions)
        {
            #region Trace Code
            if (TraceServerModuleInfo.IncludeInterfaceCall)
            {
                TraceServerModuleInfo.InterfaceCall("=> " + nameof(ServerManager) + "." + nameof(CloseSession));
            }
            #endregion

            var context = CreateRequestContext(
                requestHeader,
                null,
                ServiceType.CloseSession,
                channelContext);

            try
            {
                var data = new CloseSessionAsyncRequestData()
                {
                    Context = context,
                    Session = context.Session,
                    DeleteSubscriptions = deleteSubscriptions
                };

                // close the session in the background.
                RunInThreadPool(OnCloseSession, data);

                return OnRequestComplete(context);
            }
            catch (Exception e)
            {
                return OnRequestError(context, e);
            }
            #region Trace Code
            finally
            {
                if (TraceServerModuleInfo.IncludeInterfaceCall)
                {
                    TraceServerModuleInfo.InterfaceCall("<= " + nameof(ServerManager) + "." + nameof(CloseSession));
                }
            }
            #endregion
        }

        /// <summary>
        /// Called when a session has expired or must be closed by the server.
        /// </summary>
        /// <param name="session">The session to close.</param>
        /// <param name="error">The reason for closing the session.</param>
        public void SessionExpired(Session session, uint error = StatusCodes.BadTimeout)
        {
            // Expired sessions never delete their subscriptions, and there is no request context
            // because the server, not a client, starts this close.
            var data = new CloseSessionAsyncRequestData()
            {
                Context = null,
                Session = session,
                DeleteSubscriptions = false
            };

            // Only BadTimeout counts toward SessionTimeoutCount; any other reason closes the
            // session without touching that counter.
            if (error == StatusCodes.BadTimeout)
            {
                lock (m_diagnostics)
                {
                    m_diagnostics.ServerDiagnosticsSummary.SessionTimeoutCount++;
                }
            }

            RunInThreadPool(OnCloseSession, data);
        }

        /// <summary>
        /// Closes a session in a thread pool thread.
        /// </summary>
        /// <param name="data">The close session data.</param>
        /// <param name="error">The error reported by the thread pool.</param>
        private void OnCloseSession(object data, StatusCode error)
        {
            #region Trace Code
            if (TraceServerModuleInfo.IncludeInterfaceCall)
            {
                TraceServerModuleInfo.InterfaceCall("=> " + nameof(ServerManager) + "." + nameof(OnCloseSession));
            }
            #endregion

            // When the thread pool reports an error, nothing happens: CurrentSessionCount is not
            // decremented and the session is not closed.
            if (error.IsBad())
            {
                if (TraceStackModuleInfo.IncludeProgramFlow)
                {
                    TraceStackModuleInfo.ProgramFlow("ServerManager: OnCloseSession Aborted.");
                }
                return;
            }

            var closeData = (CloseSessionAsyncRequestData)data;

            try
            {
                // update diagnostics.
                lock (m_diagnostics)
                {
                    // The count drops before the managers are told, so it is decremented even if
                    // closing the session fails.
                    m_diagnostics.ServerDiagnosticsSummary.CurrentSessionCount--;
                }

                SessionClosed(closeData.Session, closeData.DeleteSubscriptions);
            }
            catch (Exception e)
            {
                TraceServerModuleInfo.Error(e, "Unexpected error closing session. " + e.Message);
            }
            #region Trace Code
            finally
            {
                if (TraceServerModuleInfo.IncludeInterfaceCall)
                {
                    TraceServerModuleInfo.InterfaceCall("<= " + nameof(ServerManager) + "." + nameof(OnCloseSession));
                }
            }
            #endregion
        }
        #endregion

        #region Browse
        /// <summary>
        /// Processes a asynchronous browse request.
        /// </summary>
        private void BeginBrowse(RequestContext context)
        {
            if (TraceServerModuleInfo.IncludeInterfaceCall)
            {
                TraceServerModuleInfo.InterfaceCall("=> " + nameof(ServerManager) + "." + nameof(BeginBrowse));
            }

            // There is no catch here, so request-level errors propagate to the caller after the
            // exit trace.
            try
            {
                var incoming = context.Incoming;
                var request = (BrowseRequest)(context.Incoming.Request);

                // ensure there is something to return.
                if (request.NodesToBrowse == null || request.NodesToBrowse.Count == 0)
                {
                    throw new StatusException(StatusCodes.BadNothingToDo);
                }

                // check operation limits.
                if (request.NodesToBrowse.Count > m_sessionLimits.MaxNodesPerBrowse)
                {
                    throw new StatusException(StatusCodes.BadTooManyOperations);
                }

                if (TraceServerModuleInfo.IncludeInterfaceCall)
                {
                    TraceServerModuleInfo.InterfaceCall("NodesToBrowse.Count={0}", request.NodesToBrowse.Count);
                    // Distinct makes a node that is browsed several times appear once in the
                    // trace.
                    TraceServerModuleInfo.InterfaceCall(
                        "NodeIds={0}",
                        new Variant(
                            new List<NodeId>(
                                request.NodesToBrowse
                                .Select(i => i.NodeId)
                                .Distinct())));
                }

                var results = new BrowseResultCollection(request.NodesToBrowse.Count);
                var pending = new List<BrowseOperationHandle>(request.NodesToBrowse.Count);

                ViewHandle viewHandle = null;

                // check that the view is valid.
                StatusCode error = RootNodeManager.GetViewHandle(
                    context,
                    request.View,
                    out viewHandle);

                // An invalid view fails the whole request, not individual nodes.
                if (StatusCode.IsBad(error))
                {
                    throw new StatusException(error);
                }

                // create object used to track the progress of the async operations.
                var data = new BrowseAsyncRequestData()
                {
                    Context = context,
                    Incoming = incoming,
                    Request = request,
                    Results = results,
                    OperationCount = request.NodesToBrowse.Count
                };

                bool complete = false;

                for (int ii = 0; ii < request.NodesToBrowse.Count; ii++)
                {
                    // verify valid browse direction.
                    if (request.NodesToBrowse[ii].BrowseDirection < BrowseDirection.Forward ||
                        request.NodesToBrowse[ii].BrowseDirection > BrowseDirection.Both)
                    {
                        // record error result.
                        lock (data)
                        {
                            results.Add(new BrowseResult()
                            {
                                StatusCode = StatusCodes.BadBrowseDirectionInvalid
                            });

                            if (data.OperationComplete())
                            {
                                complete = true;
                            }
                        }
                        continue;
                    }

                    // get the initial browse handle.
                    BrowseHandle browseHandle = null;

                    error = RootNodeManager.GetBrowseHandle(context, viewHandle, request.NodesToBrowse[ii].NodeId, out browseHandle);
                    
                    // record error result.
                    if (StatusCode.IsBad(error))
                    {
                        lock (data)
                        {
                            results.Add(new BrowseResult()
                            {
                                StatusCode = error
                            });

                            if (data.OperationComplete())
                            {
                                complete = true;
                            }
                        }
                        continue;
                    }
                    
                    // save operation handle for later processing.
                    pending.Add(new BrowseOperationHandle(browseHandle, viewHandle)
                    {
                        Index = ii
                    });
                    
                    // A null placeholder keeps each result at the same index as its node, so
                    // OnBrowseComplete can write by operationHandle.Index. Every branch of this
                    // loop adds exactly one entry.
                    results.Add(null);
                }
                
                // browse new references.
                if (pending.Count > 0)
                {
                    for (int ii = 0; ii < pending.Count; ii++)
                    {
                        // create continuation point.
                        var continuationPoint = new ContinuationPoint()
                        {
                            NodeManager = pending[ii].NodeManager,
                            NodeToBrowse = pending[ii].BrowseHandle,
                            Settings = request.NodesToBrowse[pending[ii].Index],
                            MaxReferencesPerNode = request.RequestedMaxReferencesPerNode
                        };

                        // start the asyn operation.
                        error = continuationPoint.NodeManager.BeginBrowse(context, pending[ii], continuationPoint, false, OnBrowseComplete, data);

                        // record any error result.
                        if (StatusCode.IsBad(error))
                        {
                            lock (data)
                            {
                                results[pending[ii].Index] = new BrowseResult()
                                {
                                    StatusCode = error
                                };

                                if (data.OperationComplete())
                                {
                                    complete = true;
                                }
                            }
                        }
                    }
                }

                // complete the call if all done synchronously.
                if (complete)
                {
                    EndBrowse(data, false);
                }
            }
            finally
            {
                if (TraceServerModuleInfo.IncludeInterfaceCall)
                {
                    TraceServerModuleInfo.InterfaceCall("<= " + nameof(ServerManager) + "." + nameof(BeginBrowse));
                }
            }
        }

        /// <summary>
        /// Called when a browse method completes.
        /// </summary>
        /// <param name="operationHandle">The operation handle.</param>
        /// <param name="callbackData">The callback data.</param>
        /// <param name="browseResult">The browse result.</param>
        /// <param name="continuationPoint">The continuation point.</param>
        /// <param name="doNotBlockThread">if set to <c>true</c> the completion must not do anything lengthy and must not block the calling thread.</param>
        private void OnBrowseComplete(
            BrowseOperationHandle operationHandle,
            object callbackData,
            BrowseResult browseResult,
            ContinuationPoint continuationPoint,
            bool doNotBlockThread)
        {
            try
            {
                var data = callbackData as BrowseAsyncRequestData;
                bool complete = false;
                
                // The lock guards the shared results, the continuation point count and the
                // completion counter against callbacks that finish concurrently.
                lock (data)
                {
                    // set the reference results.
                    data.Results[operationHandle.Index] = browseResult;

                    for (int jj = 0; jj < browseResult.References.Count; jj++)
                    {
                        // Each reference is trimmed by the result mask of the node it came from.
                        data.Request.NodesToBrowse[operationHandle.Index].ApplyResultMask(browseResult.References[jj]);
                    }

                    // apply any continuation point.
                    if (continuationPoint != null)
                    {
                        // check limits.
                        if (data.ContinuationPointCount < m_sessionLimits.MaxBrowseContinuationPoints)
                        {
                            data.ContinuationPointCount++;
                            data.Context.Session.SaveContinuationPoint(continuationPoint);
                        }
                        else
                        {
                            data.Results[operationHandle.Index] = new BrowseResult()
                            {
                                StatusCode = StatusCodes.BadNoContinuationPoints
                            };
                            // dispose the continuation point
                            continuationPoint.Dispose();
                        }

                    }

                    // notify the server that the request is complete.
                    if (data.OperationComplete())
                    {
                        complete = true;
                    }

                }

                // EndBrowse runs outside the lock, after the last operation has been recorded.
                if (complete)
                {
                    EndBrowse(data, doNotBlockThread);
                }
            }
            catch (Exception e)
            {
                // Exceptions are only logged and never reach the node manager that made the
                // callback.
                TraceServerModuleInfo.Error(e, "Unexpected error processing OnBrowseComplete.");
            }
        }

        #region AsyncOperation
        // BrowseAsyncRequestData: built once, from ServerManager.RolesAndUsers.cs (the fuller copy, with DiagnosticInfos).
        #endregion
        #endregion
    }
}
