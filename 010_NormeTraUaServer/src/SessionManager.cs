/*
 * Keeps the server's sessions in a dictionary keyed by authentication token and runs their life
 * cycle. CreateSession checks the session limits, issues the token, the server nonce and the
 * revised timeout, then stores the Session built by the overridable factory. ActivateSession finds
 * the session by token and validates the client's identity token, either through ImpersonateUser
 * handlers or the built-in policy checks, then evaluates roles and activates it.
 * CreateRequestContext maps each later request to its session, and CloseSession removes and
 * disposes it. One lock object guards the shared state: session validation runs inside it, while
 * session construction, identity checks, event raising and closing run outside it. Startup starts
 * a timer that checks sessions for expiry and clock jumps; Shutdown and Dispose stop that timer
 * and dispose every session.
 */
#region Using Directives

using System;
using System.Collections.Generic;
using System.Globalization;
using System.Threading;
using System.Security.Cryptography;

using NormeTra.UaBase;

#endregion

namespace NormeTra.UaServer
{
    /// <summary>
    /// Manages the sessions for an server instance.
    /// </summary>
    public class SessionManager : ISessionManager, IDisposable
    {
        /// <summary>
        /// Initializes the instance with the server.
        /// </summary>
        /// <param name="server">The server.</param>
        /// <param name="limits">Session limit settings.</param>
        public SessionManager(ServerManager server, SessionLimits limits)
        {
            // Both arguments are required. The limits object is read on every create, activate and
            // cleanup pass, so a null would otherwise fail much later.
            if (server == null) throw new ArgumentNullException("server");
            if (limits == null) throw new ArgumentNullException("limits");

            m_server = server;
            m_limits = limits;

            // allocate reusable objects.
            m_sessions = new Dictionary<NodeId, Session>();
            // This one generator produces every server nonce for CreateSession and
            // ActivateSession, and both use it only while holding m_lock.
            m_nonceGenerator = RandomNumberGenerator.Create();
            m_shutdownEvent = new ManualResetEvent(true);
        }

        #region IDisposable Members

        /// <summary>
        /// Frees any resources held by the session manager.
        /// </summary>
        public void Dispose()
        {
            Dispose(true);

            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// An overrideable version of the Dispose.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (disposing)
            {
                List<Session> sessions = null;

                lock (m_lock)
                {
                    // The sessions are copied to a snapshot and the dictionary is cleared under
                    // the lock. They are then disposed outside it, so session disposal code never
                    // runs while m_lock is held.
                    sessions = GetSessions(null);
                    m_sessions.Clear();
                }

                foreach (Session enumerator in sessions)
                {
                    enumerator.Dispose();
                }

                // The timer is disposed and set to null, so a second Dispose skips it.
                if (m_monitoringTimer != null)
                {
                    m_monitoringTimer.Dispose();
                    m_monitoringTimer = null;
                }

                if (m_shutdownEvent != null)
                {
                    IDisposable disposable = m_shutdownEvent;
                    if (disposable != null)
                    {
                        disposable.Dispose();
                    }
                    m_shutdownEvent = null;
                }

                if (m_nonceGenerator != null)
                {
                    // The generator is released through IDisposable only when it implements that
                    // interface.
                    IDisposable disposable = m_nonceGenerator as IDisposable;
                    if (disposable != null)
                    {
                        disposable.Dispose();
                    }
                    m_nonceGenerator = null;
                }
            }
        }
        #endregion

        #region Public Properties
        /// <summary>
        /// Gets the session limits.
        /// </summary>
        /// <value>The session limits.</value>
        public SessionLimits SessionLimits
        {
            get { return m_limits; }
        }
        #endregion

        #region Public Methods
        /// <summary>
        /// Starts the session manager.
        /// </summary>
        public virtual void Startup()
        {
            // Trace calls are guarded by the Include flags, so message arguments are built only
            // when that trace level is on. The finally block logs the exit even if the body
            // throws.
            if (TraceBase<TraceServerInternalModuleInfo>.IncludeProgramFlow)
            {
                TraceBase<TraceServerInternalModuleInfo>.ProgramFlow("=> SessionManager.Startup()");
            }

            try
            {
                // The cleanup timer's first due time and its period are both a tenth of
                // MinSessionTimeout. With a 10000 ms minimum, DoSessionCleanup runs every 1000 ms,
                // so an expired session is noticed within about a tenth of the shortest allowed
                // timeout.
                lock (m_lock)
                {
                    // Calling Startup again replaces the running timer instead of adding a second
                    // one.
                    if (m_monitoringTimer != null)
                    {
                        m_monitoringTimer.Dispose();
                        m_monitoringTimer = null;
                    }

                    // start monitoring
                    m_monitoringTimer = new Timer(DoSessionCleanup, null, (int)m_limits.MinSessionTimeout/10, (int)m_limits.MinSessionTimeout/10);
                }
            }
            finally
            {
                if (TraceBase<TraceServerInternalModuleInfo>.IncludeProgramFlow)
                {
                    TraceBase<TraceServerInternalModuleInfo>.ProgramFlow("<= SessionManager.Startup()");
                }
            }
        }

        /// <summary>
        /// Shuts down the session manager.
        /// </summary>
        public virtual void Shutdown()
        {
            if (TraceBase<TraceServerInternalModuleInfo>.IncludeProgramFlow)
            {
                TraceBase<TraceServerInternalModuleInfo>.ProgramFlow("=> SessionManager.Shutdown()");
            }

            try
            {
                // Unlike Dispose, Shutdown disposes each session while still holding m_lock and
                // then empties the dictionary. The lock and the nonce generator stay alive, so
                // Startup can start the timer again afterwards.
                lock (m_lock)
                {
                    if (m_monitoringTimer != null)
                    {
                        m_monitoringTimer.Dispose();
                        m_monitoringTimer = null;
                    }

                    // disconnect sessions;
                    foreach (Session session in m_sessions.Values)
                    {
                        session.Dispose();
                    }

                    // The dictionary is cleared only after the loop, because removing entries
                    // inside the foreach would invalidate the enumerator.
                    m_sessions.Clear();
                }
            }
            finally
            {
                if (TraceBase<TraceServerInternalModuleInfo>.IncludeProgramFlow)
                {
                    TraceBase<TraceServerInternalModuleInfo>.ProgramFlow("<= SessionManager.Shutdown()");
                }
            }
        }

        /// <summary>
        /// Creates a session.
        /// </summary>
        /// <param name="context">The context.</param>
        /// <param name="serverCertificate">The server certificate.</param>
        /// <param name="sessionName">Name of the session.</param>
        /// <param name="clientNonce">The client nonce.</param>
        /// <param name="clientDescription">The client description.</param>
        /// <param name="endpointUrl">The endpoint URL.</param>
        /// <param name="clientCertificate">The client certificate.</param>
        /// <param name="requestedSessionTimeout">The requested session timeout.</param>
        /// <param name="maxResponseMessageSize">Maximum size of the response message.</param>
        /// <param name="sessionId">The session id.</param>
        /// <param name="authenticationToken">The authentication token.</param>
        /// <param name="serverNonce">The server nonce.</param>
        /// <param name="revisedSessionTimeout">The revised session timeout.</param>
        /// <returns>The new session.</returns>
        public virtual Session CreateSession(RequestContext context, ICertificate serverCertificate, string sessionName, byte[] clientNonce, ApplicationDescription clientDescription, string endpointUrl, ICertificate clientCertificate, double requestedSessionTimeout, uint maxResponseMessageSize, out NodeId sessionId, out NodeId authenticationToken, out byte[] serverNonce, out double revisedSessionTimeout)
        {
            if (TraceBase<TraceServerInternalModuleInfo>.IncludeProgramFlow)
            {
                TraceBase<TraceServerInternalModuleInfo>.ProgramFlow("=> SessionManager.CreateSession(SessionName={0},ClientCertificate={1})", sessionName, (clientCertificate != null) ? clientCertificate.CommonName : null);
            }

            try
            {
                sessionId = NodeId.Null;
                // The out parameters get defaults up front. The revised timeout starts as the
                // requested value and is only clamped further down.
                revisedSessionTimeout = requestedSessionTimeout;
                Session session = null;

                // obtain session lock.
                lock (m_lock)
                {
                    // check for resource exhaustion.
                    if (m_limits.MaxSessionCount > 0 && m_sessions.Count >= m_limits.MaxSessionCount)
                    {
                        // A MaxSessionCount of zero turns this check off. When the limit is
                        // reached, expired sessions are only counted here, not removed. With a
                        // limit of 100, 100 stored sessions and 3 expired, 97 is below 100 and
                        // creation goes ahead; with none expired, BadTooManySessions is thrown.
                        int expired = 0;

                        // check if any sessions have expired.
                        foreach (Session entry in m_sessions.Values)
                        {
                            if (entry.CheckIfExpired(m_limits.MinSessionTimeout))
                            {
                                expired++;
                            }
                        }

                        // check if expired sessions freed up resources.
                        if (m_sessions.Count-expired >= m_limits.MaxSessionCount)
                        {
                            throw new StatusException(StatusCodes.BadTooManySessions);
                        }
                    }

                    // The per-client check runs only once the total count reaches
                    // MaxSessionsPerClient, since fewer sessions in all cannot include that many
                    // from one client. It counts unexpired sessions whose client ApplicationUri
                    // equals the new client's. The strings are compared with ==, so two null URIs
                    // count as the same application. With a limit of 2 and two live sessions from
                    // one URI, a third is rejected.
                    if (m_limits.MaxSessionsPerClient > 0 && m_sessions.Count >= m_limits.MaxSessionsPerClient)
                    {
                        int matching = 0;
                        string applicationUri = clientDescription.ApplicationUri;

                        // count the active sessions of the same client application.
                        foreach (Session entry in m_sessions.Values)
                        {
                            // Each stored session's client URI is read from its diagnostics
                            // record.
                            string clientApplicationUri = entry.SessionDiagnostics.SessionDiagnostics.ClientDescription.ApplicationUri;

                            if (applicationUri == clientApplicationUri && !entry.CheckIfExpired(m_limits.MinSessionTimeout))
                            {
                                matching++;
                            }
                        }

                        // check if the client already has too many sessions.
                        if (matching >= m_limits.MaxSessionsPerClient)
                        {
                            throw new StatusException(StatusCodes.BadTooManySessions);
                        }
                    }

                    // assign authentication token.
                    authenticationToken = null;

                    // Only secured channels create authentication tokens using GUID's because the token
                    // cannot be observed on the network.
                    if  (!String.IsNullOrEmpty(context.ChannelContext.SecureChannelId) && context.ChannelContext.SecurityMode != NormeTra.UaBase.MessageSecurityMode.None)
                    {
                        // On a channel that has a secure channel id and a security mode other than
                        // None, the token is a random GUID NodeId in namespace index 1.
                        authenticationToken = new NodeId(Guid.NewGuid(), 1);
                    }

                    // all other channels generate cryptographically secure tokens.
                    if (authenticationToken == null)
                    {
                        // Otherwise the token is 32 bytes from a fresh generator, wrapped as an
                        // opaque NodeId in namespace index 0. The token becomes the dictionary
                        // key, so every later request must present it. It is separate from the
                        // session id handed back to the caller.
                        byte[] bytes = new byte[32];
                        RandomNumberGenerator.Create().GetBytes(bytes);
                        authenticationToken = new NodeId(bytes, 0);
                    }

                    // validate requested timeout.
                    if (m_limits.MaxSessionTimeout != 0)
                    {
                        // A MaxSessionTimeout of zero means no upper bound. Both bounds test the
                        // requested value. With a maximum of 3600000 and a minimum of 10000, a
                        // request of 7200000 becomes 3600000, 500 becomes 10000, and 60000 passes
                        // unchanged.
                        if (requestedSessionTimeout > m_limits.MaxSessionTimeout)
                        {
                            revisedSessionTimeout = m_limits.MaxSessionTimeout;
                        }
                    }

                    if (requestedSessionTimeout < m_limits.MinSessionTimeout)
                    {
                        revisedSessionTimeout = m_limits.MinSessionTimeout;
                    }

                    // create the server nonce. 
                    serverNonce = new byte[m_limits.MinNonceLength];
                    // The nonce length comes from MinNonceLength. The same array is returned to
                    // the client and passed to the new session through the factory.
                    m_nonceGenerator.GetBytes(serverNonce);

                    // create the session name.
                    if (String.IsNullOrEmpty(sessionName))
                    {
                        // Unnamed sessions get a sequential name from a counter guarded by m_lock:
                        // the first becomes "Session #1", the next "Session #2". Named sessions
                        // leave the counter untouched.
                        sessionName = String.Format(CultureInfo.InvariantCulture, "Session #{0}", ++m_lastSessionId);
                    }
                }

                // create the session;
                session = CreateSession(
                    context,
                    serverCertificate,
                    authenticationToken,
                    serverNonce,
                    sessionName,
                    clientDescription,
                    endpointUrl,
                    clientCertificate,
                    revisedSessionTimeout,
                    maxResponseMessageSize);

                // The session is built outside the lock by the overridable factory, so a slow
                // constructor does not hold m_lock. Callers see its Id as the session id, not the
                // authentication token.
                sessionId = session.Id;

                // add to session collection.
                lock (m_lock)
                {
                    // Dictionary.Add throws ArgumentException if the token key is already present.
                    m_sessions.Add(authenticationToken, session);
                }

                // The Created event fires only after the session is in the collection, so a
                // handler can already look it up. RaiseSessionEvent logs handler exceptions, so
                // they do not fail the call.
                RaiseSessionEvent(session, SessionEventReason.Created);

                return session;
            }
            finally
            {
                if (TraceBase<TraceServerInternalModuleInfo>.IncludeProgramFlow)
                {
                    TraceBase<TraceServerInternalModuleInfo>.ProgramFlow("<= SessionManager.CreateSession()");
                }
            }
        }

        /// <summary>
        /// Activates the session.
        /// </summary>
        /// <param name="context">The context.</param>
        /// <param name="authenticationToken">The authentication token.</param>
        /// <param name="clientSignature">The signature provided by the client.</param>
		/// <param name="clientSoftwareCertificates">The list of client certificate (if available).</param>
        /// <param name="userIdentityToken">The identity token provided by the client.</param>
        /// <param name="userTokenSignature">The signature for the user token provided by the client.</param>
        /// <param name="localeIds">The locale selected by the client.</param>
        /// <param name="serverNonce">The server nonce.</param>
        /// <returns>True if the session requires a signed challenge during subsequent activation requests.</returns>
        public virtual bool ActivateSession(
            RequestContext context,
            NodeId authenticationToken,
            SignatureData clientSignature,
            List<SignedSoftwareCertificate> clientSoftwareCertificates,
            ExtensionObject userIdentityToken,
            SignatureData userTokenSignature,
            StringCollection localeIds,
            out byte[] serverNonce)
        {
            if (TraceBase<TraceServerInternalModuleInfo>.IncludeProgramFlow)
            {
                TraceBase<TraceServerInternalModuleInfo>.ProgramFlow("=> SessionManager.ActivateSession(SessionId={0})", context.SessionId);
            }

            try
            {
                // serverNonce is an out parameter and must be set on every path. It is replaced
                // under the lock once the session has been found.
                serverNonce = null;
                Session session = null;
                UserIdentityToken identityToken = null;
                UserTokenPolicy policy = null;

                lock (m_lock)
                {
                    // look up the session using the authentication token.
                    if (!m_sessions.TryGetValue(authenticationToken, out session))
                    {
                        // An unknown token is reported as BadSessionClosed, so a closed session
                        // and a token that was never issued give the same result here.
                        throw new StatusException(StatusCodes.BadSessionClosed);
                    };

                    // reset server nonce used to generate the signature sent in the next response.
                    serverNonce = new byte[m_limits.MinNonceLength];
                    // A new nonce is generated on every activation attempt, before validation. The
                    // same array goes to ValidateBeforeActivate, to Activate and back to the
                    // caller.
                    m_nonceGenerator.GetBytes(serverNonce);

                    // verify input data.
                    session.ValidateBeforeActivate(
                        context,
                        clientSignature,
                        clientSoftwareCertificates,
                        userIdentityToken,
                        userTokenSignature,
                        localeIds,
                        serverNonce,
                        out identityToken,
                        out policy);
                }

                // userIdentity is the identity the session will carry. effectiveIdentity replaces
                // it when an IdentityValidationCompleted handler sets one. validationError stays
                // Good unless a check below sets it.
                UserIdentity userIdentity = null;
                UserIdentity effectiveIdentity = null;
                StatusCode validationError = StatusCodes.Good;

                try
                {
                    // call userValidator.
                    var handler = m_ImpersonateUser;

                    // When an ImpersonateUser handler is attached, it alone decides the identity.
                    // The built-in policy checks and the IdentityValidationCompleted event are
                    // skipped, and EffectiveIdentity is not read from its arguments.
                    if (handler != null)
                    {
                        var args = new ImpersonateEventArgs(context.ChannelContext, identityToken, policy);

                        if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall)
                        {
                            TraceBase<TraceServerModuleInfo>.InterfaceCall("CALL ImpersonateUser");
                        }

                        try
                        {
                            // A handler exception is logged and rethrown. The outer catch then
                            // turns any exception that is not a StatusException into
                            // BadIdentityTokenInvalid.
                            handler(session, args);
                        }
                        catch (Exception exception)
                        {
                            if (TraceBase<TraceServerModuleInfo>.IncludeError)
                            {
                                TraceBase<TraceServerModuleInfo>.Error(exception, "Unexpected error raising ImpersonateUser event");
                            }

                            throw;
                        }

                        // A bad IdentityValidationError from the handler takes precedence.
                        // Otherwise the handler's Identity is used; if that is null, the fallback
                        // further down builds an identity from the token.
                        if (StatusCode.IsBad(args.IdentityValidationError))
                        {
                            validationError = args.IdentityValidationError;
                        }
                        else
                        {
                            userIdentity = args.Identity;
                        }
                    }
                    else
                    {
                        // validate user identity token by using the user managers.
                        if (policy != null)
                        {
                            // Without impersonation handlers, the token type of the policy chosen
                            // in ValidateBeforeActivate selects the check. A null policy skips the
                            // switch entirely and leaves validationError Good.
                            switch(policy.TokenType)
                            {
                                case UserTokenType.Anonymous:
                                {
                                    // Anonymous logon is refused only when identity settings exist
                                    // and disable it; with no settings object it is allowed. An
                                    // identity is created either way, but a bad validationError
                                    // still stops activation later.
                                    if (session.Server.Settings.UserIdentitySettings != null)
                                    {
                                        if (!session.Server.Settings.UserIdentitySettings.EnableAnonymous)
                                        {
                                            validationError = StatusCodes.BadUserAccessDenied;
                                        }
                                    }

                                    userIdentity = new UserIdentity(identityToken);
                                    break;
                                }

                                case UserTokenType.UserName:
                                {
                                    // User name logon needs identity settings that enable it. A
                                    // missing settings object denies it, which is the opposite of
                                    // the anonymous default.
                                    if (session.Server.Settings.UserIdentitySettings == null || !session.Server.Settings.UserIdentitySettings.EnableUserName)
                                    {
                                        validationError = StatusCodes.BadUserAccessDenied;
                                        break;
                                    }
                                    
                                    // If the token is not a UserNameIdentityToken, the cast yields
                                    // null and the next property access throws. The outer catch
                                    // reports that as BadIdentityTokenInvalid.
                                    UserNameIdentityToken userNameInformation = identityToken as UserNameIdentityToken;

                                    if (String.IsNullOrEmpty(userNameInformation.UserName))
                                    {
                                        validationError = StatusCodes.BadIdentityTokenInvalid;
                                        break;
                                    }

                                    // Credentials are checked only through the server's
                                    // UserManager. When it is null, control falls through to the
                                    // denial after this block.
                                    if (session.Server.UserManager != null)
                                    {
                                        if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall)
                                        {
                                            TraceBase<TraceServerModuleInfo>.InterfaceCall("=> SessionManager.ActivateSession.UserManager");
                                        }

                                        try
                                        {
                                            // verify user name and password.
                                            IUser user = session.Server.UserManager.FindUser(userNameInformation.UserName);

                                            // An unknown user and a wrong password give the same
                                            // BadUserAccessDenied, so the result does not reveal
                                            // which check failed.
                                            if (user == null)
                                            {
                                                validationError = StatusCodes.BadUserAccessDenied;
                                            }
                                            else if (!user.VerifyUser(userNameInformation.DecryptedPassword))
                                            {
                                                validationError = StatusCodes.BadUserAccessDenied;
                                            }
                                            else
                                            {
                                                // check for expired password.
                                                userIdentity = new UserIdentity(identityToken);
                                                // Bit 0x00000008 of the user's configuration mask
                                                // sets MustChangePassword on the new identity. No
                                                // other bits are read here.
                                                userIdentity.MustChangePassword = (user.UserConfigurationMask & 0x00000008) != 0;
                                            }
                                            // This break leaves the switch from inside the try,
                                            // after the finally trace has run. The denial below is
                                            // therefore reached only when there is no UserManager.
                                            break;
                                        }
                                        finally
                                        {
                                            if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall)
                                            {
                                                TraceBase<TraceServerModuleInfo>.InterfaceCall("<= SessionManager.ActivateSession.UserManager");
                                            }
                                        }
                                    }

                                    validationError = StatusCodes.BadUserAccessDenied;
                                    break;
                                }

                                case UserTokenType.Certificate:
                                {                        
                                    // Certificate logon likewise needs identity settings that
                                    // enable it.
                                    if (session.Server.Settings.UserIdentitySettings == null || !session.Server.Settings.UserIdentitySettings.EnableCertificate)
                                    {
                                        validationError = StatusCodes.BadUserAccessDenied;
                                        break;
                                    }

                                    var certificateIdentityToken = identityToken as X509IdentityToken;

                                    if (certificateIdentityToken != null)
                                    {
                                        // verify the client certificate.
                                        if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall)
                                        {
                                            TraceBase<TraceServerModuleInfo>.InterfaceCall("=> SessionManager.ActivateSession.UserCertificateValidator");
                                        }

                                        try
                                        {
                                            // Any exception from the validator, whatever its type,
                                            // maps to BadIdentityTokenRejected and leaves
                                            // userIdentity null.
                                            session.Server.UserCertificateValidator.Validate(certificateIdentityToken.Certificate);
                                            userIdentity = new UserIdentity(identityToken);
                                        }
                                        catch (Exception)
                                        {
                                            validationError = StatusCodes.BadIdentityTokenRejected;
                                        }
                                        finally
                                        {
                                            if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall)
                                            {
                                                TraceBase<TraceServerModuleInfo>.InterfaceCall("<= SessionManager.ActivateSession.UserCertificateValidator");
                                            }
                                        }
                                    }
                                    else
                                    {
                                        // A certificate policy whose token is not an
                                        // X509IdentityToken is denied.
                                        validationError = StatusCodes.BadUserAccessDenied;
                                    }
                                    break;
                                }

                                case UserTokenType.IssuedToken:
                                {
                                    // Issued tokens have no built-in check and are denied here.
                                    // Only an ImpersonateUser handler can accept them, because the
                                    // handler bypasses this switch.
                                    validationError = StatusCodes.BadUserAccessDenied;
                                    break;
                                }

                                default:
                                {
                                    // Any other token type is denied.
                                    validationError = StatusCodes.BadUserAccessDenied;
                                    break;
                                }
                            }
                        }

                        // call event handlers.
                        var completedHandler = m_IdentityValidationCompleted;

                        // IdentityValidationCompleted handlers see the built-in result and may
                        // overwrite it. The error, the identity and an optional effective identity
                        // are copied back from the arguments, so a handler can accept a denied
                        // user or deny an accepted one.
                        if (completedHandler != null)
                        {
                            var args = new ImpersonateEventArgs(context.ChannelContext, identityToken, policy);
                            args.IdentityValidationError = validationError;
                            args.Identity = userIdentity;


                            if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall)
                            {
                                TraceBase<TraceServerModuleInfo>.InterfaceCall("CALL IdentityValidationCompleted");
                            }

                            try
                            {
                                // As with ImpersonateUser, a handler exception is logged,
                                // rethrown, and wrapped by the outer catch unless it is a
                                // StatusException.
                                completedHandler(session, args);
                            }
                            catch (Exception exception)
                            {
                                if (TraceBase<TraceServerModuleInfo>.IncludeError)
                                {
                                    TraceBase<TraceServerModuleInfo>.Error(exception, "Unexpected error raising IdentityValidationCompleted event");
                                }

                                throw;
                            }

                            // save results.
                            validationError = args.IdentityValidationError;
                            userIdentity = args.Identity;
                            effectiveIdentity = args.EffectiveIdentity;
                        }
                    }

                    // set effective identity.
                    if (effectiveIdentity != null)
                    {
                        // A non-null effective identity from a completion handler replaces the
                        // validated identity for this session.
                        userIdentity = effectiveIdentity;
                    }

                    // fall back to anonymous identity.
                    if (userIdentity == null)
                    {
                        // When no step produced an identity, one is built from the token itself,
                        // so Activate never receives a null identity.
                        userIdentity = new UserIdentity(identityToken);
                    }

                    // evaluate roles.
                    if (validationError.IsGood())
                    {
                        if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall)
                        {
                            TraceBase<TraceServerModuleInfo>.InterfaceCall("CALL ServerManager.EvaluateRoles");
                        }

                        // Roles are evaluated only when validation succeeded. The server gets the
                        // token, the chosen identity and the session.
                        uint[] roleIds = m_server.EvaluateRoles(identityToken, userIdentity, session);

                        if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall)
                        {
                            TraceBase<TraceServerModuleInfo>.InterfaceCall("DONE ServerManager.EvaluateRoles");
                        }

                        // Roles already on the identity are kept and the server's result is
                        // appended; duplicates are not removed. Existing [1, 2] plus evaluated [2,
                        // 5] gives [1, 2, 2, 5].
                        if (userIdentity.RoleIds == null)
                        {
                            userIdentity.RoleIds = roleIds;
                        }
                        else
                        {
                            List<uint> mergedRoleIds = new List<uint>(userIdentity.RoleIds);
                            mergedRoleIds.AddRange(roleIds);
                            userIdentity.RoleIds = mergedRoleIds.ToArray();
                        }
                    }
                }
                catch (Exception e)
                {
                    // StatusExceptions from handlers or role evaluation keep their own code. Any
                    // other exception becomes BadIdentityTokenInvalid, with the token in the
                    // message.
                    if (e is StatusException)
                    {
                        throw;
                    }

                    throw new StatusException(e, StatusCodes.BadIdentityTokenInvalid, "Could not validate user identity token: {0}", identityToken);
                }

                // check if user is allowed to log on.
                if (StatusCode.IsBad(validationError))
                {
                    // A bad result is thrown only here, after the handlers have run, so completion
                    // handlers see a denial before the logon is refused.
                    throw new StatusException(validationError);
                }

                // complete activation
                if (session.Activate(
                    context,
                    clientSoftwareCertificates,
                    identityToken,
                    userIdentity,
                    localeIds, 
                    serverNonce))
                {
                    // The Activated event fires and true is returned only when Session.Activate
                    // returns true. Otherwise control drops to the final return false, after the
                    // exit trace.
                    RaiseSessionEvent(session, SessionEventReason.Activated);
                    return true;
                }

            }
            finally
            {
                if (TraceBase<TraceServerInternalModuleInfo>.IncludeProgramFlow)
                {
                    TraceBase<TraceServerInternalModuleInfo>.ProgramFlow("<= SessionManager.ActivateSession()");
                }
            }

            return false;
        }

        /// <summary>
        /// Closes the session.
        /// </summary>
        /// <param name="sessionId">The session id.</param>
        public virtual void CloseSession(
            NodeId sessionId)
        {
            if (TraceBase<TraceServerInternalModuleInfo>.IncludeProgramFlow)
            {
                TraceBase<TraceServerInternalModuleInfo>.ProgramFlow("=> SessionManager.CloseSession(SessionId={0})", sessionId);
            }

            try
            {
                // session stays null when no stored session has the given id. The call then does
                // nothing beyond tracing.
                Session session = null;

                // find closes and remove session from collection (allows subsequent requests to be rejected).
                lock (m_lock)
                {
                    // Sessions are keyed by token, not by id, so closing by id scans every entry.
                    // The break right after Remove is needed, because continuing the enumeration
                    // after changing the dictionary would throw. Removing the session first, under
                    // the lock, makes requests that arrive during closing fail their lookup. The
                    // Closing event, Close and Dispose then run outside the lock.
                    foreach (KeyValuePair<NodeId,Session> entry in m_sessions)
                    {
                        if (entry.Value.Id == sessionId)
                        {
                            session = entry.Value;
                            m_sessions.Remove(entry.Key);
                            break;
                        }
                    }
                }

                // close session (subscriptions must be deleted after the session is removed from the collections).
                if (session != null)
                {
                    // raise event.
                    RaiseSessionEvent(session, SessionEventReason.Closing);

                    // close and dispose session.
                    session.Close();
                    session.Dispose();
                }
            }
            finally
            {
                if (TraceBase<TraceServerInternalModuleInfo>.IncludeProgramFlow)
                {
                    TraceBase<TraceServerInternalModuleInfo>.ProgramFlow("<= SessionManager.CloseSession()");
                }
            }
        }

        /// <summary>
        /// Creates a request context object.
        /// </summary>
        /// <param name="requestHeader">The requestHeader.</param>
        /// <param name="requestType">The requ type.</param>
        /// <param name="channelContext">The channel context.</param>
        /// <returns>The request context that must be disposed with it completes.</returns>
        public virtual RequestContext CreateRequestContext(
            RequestHeader requestHeader,
            ServiceType requestType,
            SecureChannelContext channelContext)
        {
            if (TraceBase<TraceServerInternalModuleInfo>.IncludeProgramFlow)
            {
                TraceBase<TraceServerInternalModuleInfo>.ProgramFlow("=> SessionManager.CreateRequestContext(RequestType={0})", requestType);
            }

            // session is declared outside the try so the catch block can tell whether the lookup
            // succeeded.
            Session session = null;

            try
            {
                // check for null
                if (requestHeader == null)
                {
                    // This check sits inside the try, so a null header surfaces as
                    // BadUnexpectedError wrapping the ArgumentNullException, not as the bare
                    // exception.
                    throw new ArgumentNullException("requestHeader");
                }

                // early validation for create session - no session object has been created yet.
                lock (m_lock)
                {
                    // create context for CreateSession request.
                    if (requestType == ServiceType.CreateSession)
                    {
                        // CreateSession requests have no session yet, so their context is bound to
                        // the server and no token lookup happens.
                        return new RequestContext(
                            m_server,
                            requestHeader,
                            requestType,
                            channelContext);
                    }

                    // look up the session.
                    if (!m_sessions.TryGetValue(requestHeader.AuthenticationToken, out session))
                    {
                        // An unknown token gives BadSessionIdInvalid here, unlike ActivateSession,
                        // which reports BadSessionClosed.
                        throw new StatusException(StatusCodes.BadSessionIdInvalid);
                    }

                    // check for closing.
                    if (session.IsClosed)
                    {
                        // A session that is still in the collection but already closed is
                        // rejected.
                        throw new StatusException(StatusCodes.BadSessionClosed);
                    }

                    // validate request and report activity - will raise exception if not valid.
                    session.ValidateRequest(requestHeader, requestType, channelContext);

                    // create request context object.
                    RequestContext context = new RequestContext(
                        session,
                        requestHeader,
                        requestType,
                        channelContext);

                    // save request context.
                    session.RequestStarted(context);
                    // The context is registered with the session through RequestStarted before it
                    // is returned, all under m_lock. The caller owns the context and disposes it
                    // when the request completes.
                    return context;
                }
            }
            catch (Exception e)
            {
                StatusException se = e as StatusException;

                // Only BadSessionNotActivated triggers the expiry notice, compared on CodeBits
                // rather than the full status value. session is non-null only if the lookup
                // succeeded, meaning the error came from the later checks. The original exception
                // is rethrown in every StatusException case.
                if (se != null)
                {
                    // handle session expired - session is needed to raise the session expired event.
                    if (se.StatusCode.CodeBits == StatusCodes.BadSessionNotActivated.CodeBits)
                    {
                        if (session != null)
                        {
                            m_server.SessionExpired(session, StatusCodes.BadSessionNotActivated);
                        }
                    }

                    throw;
                }

                // Any exception that is not a StatusException is wrapped as BadUnexpectedError.
                throw new StatusException(e, StatusCodes.BadUnexpectedError);
            }
            finally
            {
                if (TraceBase<TraceServerInternalModuleInfo>.IncludeProgramFlow)
                {
                    TraceBase<TraceServerInternalModuleInfo>.ProgramFlow("<= SessionManager.CreateRequestContext()");
                }
            }
        }

        /// <summary>
        /// Returns all sessions for the user.
        /// </summary>
        /// <param name="userName">Name of the user used during ActivateSession().</param>
        /// <returns>The list of all sessions of this user.</returns>
        internal List<Session> GetSessionsOfUser(string userName)
        {
            if (TraceBase<TraceServerInternalModuleInfo>.IncludeProgramFlow)
            {
                TraceBase<TraceServerInternalModuleInfo>.ProgramFlow("=> SessionManager.GetSessionsOfUser ("+userName+")");
            }

            try
            {
                // Works on a snapshot from GetSessions, so the lock is not held while identities
                // are inspected. Only sessions whose identity token type is UserName and whose
                // user name matches exactly (ordinal string equality) are returned. The list is
                // empty when none match.
                List<Session> sessionsOfUser = new List<Session>();

                foreach (var session in GetSessions(null))
                {
                    if (session.Identity.TokenType != UserTokenType.UserName) 
                    {
                        continue;
                    }
                    if (session.Identity.UserName != userName)
                    {
                        continue;
                    }

                    sessionsOfUser.Add(session);
                }

                return sessionsOfUser;
            }
            finally
            {
                if (TraceBase<TraceServerInternalModuleInfo>.IncludeProgramFlow)
                {
                    TraceBase<TraceServerInternalModuleInfo>.ProgramFlow("<= SessionManager.GetSessionsOfUser");
                }
            }
        }

        /// <summary>
        /// Returns all sessions with invalid certificate user tokens.
        /// Returns all sessions with certificate user tokens that have certificates
        /// that are no longer trusted. 
        /// </summary>
        /// <remarks>Unique to UA Server .NET.</remarks>
        /// <returns>The list of all sessions with invalid certificate user tokens.</returns>
        internal List<Session> GetSessionsWithInvalidCertificateUserToken()
        {
            if (TraceBase<TraceServerInternalModuleInfo>.IncludeProgramFlow)
            {
                TraceBase<TraceServerModuleInfo>.ProgramFlow("=> SessionManager.GetSessionsWithInvalidCertificateUserToken");
            }

            try
            {
                List<Session> sessionsWithInvalidCertificateUserToken = new List<Session>();

                // With no user certificate validator there is nothing to recheck, so an empty list
                // is returned.
                if (m_server.UserCertificateValidator == null) 
                {
                    return sessionsWithInvalidCertificateUserToken;
                }

                foreach (var session in GetSessions(null))
                {
                    if (session.Identity.TokenType != UserTokenType.Certificate) 
                    {
                        continue;
                    }

                    // validate certificate again
                    try
                    {
                        // Sessions that logged on with a certificate are checked again against the
                        // current validator. Any exception puts the session in the result; a
                        // certificate that passes leaves it out.
                        m_server.UserCertificateValidator.Validate(session.Identity.Certificate);
                    }
                    catch (Exception)
                    {
                        // Certificate is no longer valid
                        sessionsWithInvalidCertificateUserToken.Add(session);
                    }
                }
                return sessionsWithInvalidCertificateUserToken;
            }
            finally
            {
                if (TraceBase<TraceServerInternalModuleInfo>.IncludeProgramFlow)
                {
                    TraceBase<TraceServerModuleInfo>.ProgramFlow("<= SessionManager.GetSessionsWithInvalidCertificateUserToken");
                }
            }
        }

        /// <summary>
        /// Returns all sessions where the transport was established with a certificate that is no longer trusted.
        /// </summary>
        /// <remarks>Unique to UA Server .NET.</remarks>
        /// <returns>The list of all sessions where the trasnport was established with an untrusted certificate.</returns>
        internal List<Session> GetSessionsWithUntrustedTransportCertificates()
        {
			List<Session> sessionsWithUntrustedTransportCertificates = new List<Session>();

			foreach (var session in GetSessions(null))
            {
				// Sessions on the None security policy have no channel certificate to check and
				// are skipped.
				if (session.Context.SecurityPolicyUri == SecurityPolicyUris.None) 
                {
					continue;
				}

                // The validator defaults to the application's. When the endpoint description's
                // UserData holds an EndpointConfiguration, that endpoint's own validator is used
                // instead. A null EndpointDescription keeps the default.
                var endpointConfiguration = session.Context.ChannelContext.EndpointDescription?.UserData as NormeTra.UaBase.EndpointConfiguration;
                var validator = m_server.Application.CertificateValidator;

                if (endpointConfiguration != null)
                {
                    validator = endpointConfiguration.CertificateValidator;
                }
                
                // validate certificate again
                try
                {
                    // Any exception from Validate, whatever its cause, puts the session in the
                    // result.
                    validator.Validate(session.ClientCertificate);
                }
                catch (Exception)
                {
                    sessionsWithUntrustedTransportCertificates.Add(session);
                }
            }

            return sessionsWithUntrustedTransportCertificates;
        }

        #endregion

        #region Protected Methods

        /// <summary>
        /// A factory method to allow the derived class change the session type.
        /// </summary>
        /// <param name="context">The context.</param>
        /// <param name="serverCertificate">The server certificate.</param>
        /// <param name="sessionCookie">The session cookie.</param>
        /// <param name="serverNonce">The server nonce.</param>
        /// <param name="sessionName">Name of the session.</param>
        /// <param name="clientDescription">The client description.</param>
        /// <param name="endpointUrl">The endpoint URL.</param>
        /// <param name="clientCertificate">The client certificate.</param>
        /// <param name="sessionTimeout">The session timeout.</param>
        /// <param name="maxResponseMessageSize">Maximum size of the response message.</param>
        /// <returns>The session object.</returns>
        protected virtual Session CreateSession(
            RequestContext context,
            ICertificate serverCertificate,
            NodeId sessionCookie,
            byte[] serverNonce,
            string sessionName,
            ApplicationDescription clientDescription,
            string endpointUrl,
            ICertificate clientCertificate,
            double sessionTimeout,
            uint maxResponseMessageSize)
        {
            // sessionCookie receives the authentication token from the public CreateSession. Each
            // session also gets the request-age and continuation point limits from the shared
            // SessionLimits. Derived managers can override this virtual method to return a Session
            // subtype.
            return new Session(
                context,
                serverCertificate,
                sessionCookie,
                serverNonce,
                sessionName,
                clientDescription,
                endpointUrl,
                clientCertificate,
                sessionTimeout,
                maxResponseMessageSize,
                m_limits.MaxRequestAge,
                m_limits.MaxBrowseContinuationPoints,
                m_limits.MaxHistoryContinuationPoints,
                m_limits.MaxQueryContinuationPoints);
        }

        /// <summary>
        /// Queues an event on the server and invokes all registered callbacks.
        /// </summary>
        /// <param name="session">The session.</param>
        /// <param name="reason">The reason.</param>
        protected virtual void RaiseSessionEvent(Session session, SessionEventReason reason)
        {
            // Each reason maps to one event field. Any other reason leaves handler null, and
            // nothing is raised.
            SessionEventHandler handler = null;

            switch(reason)
            {
                case SessionEventReason.Created:
                    handler = m_SessionCreated; break;

                case SessionEventReason.Activated:
                    handler = m_SessionActivated; break;

                case SessionEventReason.Closing:
                    handler = m_SessionClosing; break;
            }

            if (handler != null)
            {
                try
                {
                    // Subscriber exceptions are logged and swallowed, so a failing handler cannot
                    // abort create, activate or close. Among several subscribers, one that throws
                    // stops those after it in the invocation list.
                    handler(session, reason);
                }
                catch (Exception e)
                {
                    TraceBase<TraceServerInternalModuleInfo>.Error(e, "Session event handler raised an exception.");
                }
            }
        }


        #endregion

        #region Private Methods
        /// <summary>
        /// Gets called when the monitoring timer expired. 
        /// </summary>
        /// <param name="data">The data.</param>
        private void DoSessionCleanup(object data)
        {
            if (TraceBase<TraceServerInternalModuleInfo>.IncludeProgramFlow)
            {
                TraceBase<TraceServerInternalModuleInfo>.ProgramFlow("=> DoSessionCleanup()");
            }

            try
            {
                bool systemClockChanged = false;

                lock (m_lock)
                {
                    // m_lastSessionExpiryCheck starts at 0, so the first pass only records the
                    // tick count. Passes run every MinSessionTimeout/10, so a gap larger than the
                    // whole MinSessionTimeout, in either direction, is treated as a clock change.
                    // With a 10000 ms minimum, a last check at 50000 and now 70000, the difference
                    // of 20000 exceeds 10000 and every session is told.
                    if (m_lastSessionExpiryCheck > 0)
                    {
                        if (Math.Abs(m_lastSessionExpiryCheck - Utils.GetTickCount()) > m_limits.MinSessionTimeout)
                        {
                            systemClockChanged = true;
                        }
                    }

                    m_lastSessionExpiryCheck = Utils.GetTickCount();
                }

                // The list is a snapshot, so expiry handling runs without m_lock. GetSessions does
                // not use the context argument.
                List<Session> sessions = GetSessions(m_server.DefaultRequestContext);

                for (int ii = 0; ii < sessions.Count; ii++)
                {
                    if (systemClockChanged)
                    {
                        // SystemClockChanged is called on each session before its expiry check in
                        // the same pass.
                        sessions[ii].SystemClockChanged();
                    }

                    if (sessions[ii].CheckIfExpired(m_limits.MinSessionTimeout))
                    {
                        // Expired sessions are handed to the server with BadTimeout; they are not
                        // removed from the dictionary here.
                        m_server.SessionExpired(sessions[ii], StatusCodes.BadTimeout);
                    }
                }
            }
            catch (Exception e)
            {
                // Errors are logged and swallowed, because an exception escaping a Timer callback
                // would otherwise end the process and stop later passes.
                TraceBase<TraceServerInternalModuleInfo>.Error(e, "Unexpected error cleaning up sessions.");
            }
            finally
            {
                if (TraceBase<TraceServerInternalModuleInfo>.IncludeProgramFlow)
                {
                    TraceBase<TraceServerInternalModuleInfo>.ProgramFlow("<= DoSessionCleanup()");
                }
            }
        }
        #endregion

        #region Events
        /// <summary>
        /// Raised after a session has been created.
        /// </summary>
        private event SessionEventHandler m_SessionCreated;

        /// <summary>
        /// Raised after a session has been activated.
        /// </summary>
        private event SessionEventHandler m_SessionActivated;

        /// <summary>
        /// Raised after a session is about to be closed.
        /// </summary>
        private event SessionEventHandler m_SessionClosing;

        /// <summary>
        /// Raised when the server needs to impersonate the user for an activated session.
        /// </summary>
        private event ImpersonateEventHandler m_ImpersonateUser;

        /// <summary>
        /// Raised after the identity token has been validated (independent of impersonation).
        /// </summary>
        private event IdentityValidationCompletedEventHandler m_IdentityValidationCompleted;

        /// <summary>
        /// Raised after a session has been created.
        /// </summary>
        public event SessionEventHandler SessionCreated
        {
            // The public events forward to private fields, which RaiseSessionEvent and
            // ActivateSession read directly.
            add { m_SessionCreated += value; }
            remove { m_SessionCreated -= value; }
        }

        /// <summary>
        /// Raised after a session has been activated.
        /// </summary>
        public event SessionEventHandler SessionActivated
        {
            add { m_SessionActivated += value; }
            remove { m_SessionActivated -= value; }
        }

        /// <summary>
        /// Raised after a session is about to be closed.
        /// </summary>
        public event SessionEventHandler SessionClosing
        {
            add { m_SessionClosing += value; }
            remove { m_SessionClosing -= value; }
        }

        /// <summary>
        /// Raised when the server needs to impersonate the user for an activated session.
        /// </summary>
        public event ImpersonateEventHandler ImpersonateUser
        {
            add { m_ImpersonateUser += value; }
            remove { m_ImpersonateUser -= value; }
        }

        /// <summary>
        /// Raised after the identity token has been validated (independent of impersonation).
        /// </summary>
        public event IdentityValidationCompletedEventHandler IdentityValidationCompleted
        {
            add { m_IdentityValidationCompleted += value; }
            remove { m_IdentityValidationCompleted -= value; }
        }
        #endregion
        /// <summary>
        /// Returns all created sessions.
        /// </summary>
        /// <param name="context">The context.</param>
        /// <returns>Returns all sessions.</returns>
        public List<Session> GetSessions(RequestContext context)
        {
            // Returns a new list copied under m_lock. Callers can iterate or dispose the sessions
            // without holding the lock and are unaffected by later additions or removals. The
            // context parameter is ignored.
            lock (m_lock)
            {
                List<Session> sessions = new List<Session>();

                foreach (Session session in m_sessions.Values)
                {
                    sessions.Add(session);
                }

                return sessions;
            }
        }

        #region Private Fields
        /// <summary>
        /// Held for every access to m_sessions, m_lastSessionId, m_lastSessionExpiryCheck and the
        /// nonce generator, and for the timer in Startup and Shutdown.
        /// </summary>
        private readonly object m_lock = new object();
        private readonly ServerManager m_server;
        private readonly SessionLimits m_limits;
        /// <summary>
        /// Keyed by authentication token, not by session id. CloseSession therefore has to scan it
        /// to find a session by id.
        /// </summary>
        private readonly Dictionary<NodeId,Session> m_sessions;
        /// <summary>
        /// Counter behind the "Session #n" names; it is incremented only for sessions created
        /// without a name.
        /// </summary>
        private long m_lastSessionId;
        /// <summary>
        /// Created by Startup and disposed by Shutdown and Dispose.
        /// </summary>
        private Timer m_monitoringTimer;
        /// <summary>
        /// Tick count of the last cleanup pass; it stays 0 until the first pass runs.
        /// </summary>
        private long m_lastSessionExpiryCheck;
        private ManualResetEvent m_shutdownEvent;
        private RandomNumberGenerator m_nonceGenerator;
        #endregion
    }
}
