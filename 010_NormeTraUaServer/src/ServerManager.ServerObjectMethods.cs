/*
 * Implements the callable methods of the OPC UA Server and ServerConfiguration objects. These
 * cover subscription queries, requested changes of server state with a timed shutdown or restart,
 * applying configuration by restarting the transport listeners, and certificate management
 * (signing request, certificate update, rejected list). Status fields on m_serverObject are
 * changed only while holding a lock on that object, because timer callbacks update the same
 * fields. m_shutdownTimer is shared by the shutdown path and ApplyChanges, and m_newCertificate
 * holds the certificate being produced or installed. After UpdateCertificate returns
 * ApplyChangesRequired = true, ApplyChanges must be called to rebuild the listeners.
 */
#region Using Directives

using System;
using System.Threading;
using System.Collections.Generic;
using System.Security.Cryptography;
using System.Linq;

using NormeTra.UaBase;
using NormeTra.UaSchema;

#endregion

#pragma warning disable CS0649

namespace NormeTra.UaServer
{
    /// <summary>
    /// Manages the resources used by the server.
    /// </summary>
    public partial class ServerManager : SessionServerBase, IServerMethods, IServerConfigurationMethods, Model.ITraceObjectMethods
    {
        #region RequestServerStateChangeData Class
        // RequestServerStateChangeData: built once, from ServerManager.NestedTypes.cs (the same fields).
        #endregion

        #region Private Methods

        /// <summary>
        /// Updates the diagnostics for an operation.
        /// </summary>
        private DiagnosticInfoCollection UpdateDiagnostics(RequestContext context, IList<StatusCode> results)
        {
            // Returns null when the caller asked for no operation-level diagnostics, so a response
            // carries no diagnostics array at all.
            if ((context.DiagnosticsMasks & DiagnosticsMasks.OperationAll) == DiagnosticsMasks.None)
            {
                return null;
            }

            DiagnosticInfoCollection diagnosticInfos = null;
            
            bool hasError = false;

            // The first pass only looks for a non-Good result, so a batch of all-Good results also
            // yields null.
            for (int ii = 0; ii < results.Count; ii++)
            {
                if (results[ii] != StatusCodes.Good)
                {
                    hasError = true;
                    break;
                }
            }

            if (hasError)
            {
                // The collection is built parallel to results, with null for Good entries. For
                // example, [Good, BadX, Good] becomes [null, diagnostics(BadX), null].
                diagnosticInfos = new DiagnosticInfoCollection();

                for (int ii = 0; ii < results.Count; ii++)
                {
                    diagnosticInfos.Add(null);

                    if (results[ii] != StatusCodes.Good)
                    {
                        diagnosticInfos[ii] = CreateDiagnostics(context, results[ii]);
                    }
                }
            }

            return diagnosticInfos;
        }
        #endregion

        #region GetMonitoredItems Method
        /// <summary>
        /// Invokes the GetMonitoredItems method.
        /// </summary>
        public StatusCode GetMonitoredItems(
            RequestContext context,
            ServerModel model,
            UInt32 subscriptionId,
            out UInt32[] serverHandles,
            out UInt32[] clientHandles)
        {
            // Both out arrays start as null so that every early return and every caught exception
            // leaves them defined.
            serverHandles = null;
            clientHandles = null;
            try
            {
                // find subscription.
                Subscription subscription = SubscriptionManager.GetSubscription(context, subscriptionId, false);

                // check that the client has privileges to access the subscription.
                if (subscription.SessionId != context.SessionId)
                {
                    // A subscription may be looked up by any session, but only the session that
                    // owns it may list its items.
                    return new StatusCode(StatusCodes.BadUserAccessDenied, "Only the owner of the subscription can call this method.");
                }

                // fetch the item ids.
                subscription.GetMonitoredItems(out serverHandles, out clientHandles);
                return StatusCodes.Good;
            }
            catch (Exception ex)
            {
                // Any failure, including a subscription that cannot be found, is converted into
                // the returned StatusCode instead of propagating to the caller.
                return new StatusCode(ex);
            }
        }
        #endregion

        #region RequestServerStateChange Method
        /// <summary>
        /// Invokes the RequestServerStateChange method.
        /// </summary>
        public StatusCode RequestServerStateChange(
            RequestContext context,
            ServerModel model,
            ServerState State,
            DateTime EstimatedReturnTime,
            UInt32 SecondsTillShutdown,
            LocalizedText Reason,
            Boolean Restart)
        {
            // The entry trace is written before the try block, and the matching exit trace is
            // written in the finally block, so each call is traced exactly once on entry and once
            // on exit.
            if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall)
            {
                TraceBase<TraceServerModuleInfo>.InterfaceCall(
                    "=> ServerManager.RequestServerStateChange");
            }

            try
            {
                // validate arguments
                if (State < ServerState.Running || State > ServerState.CommunicationFault)
                {
                    // Only states from Running to CommunicationFault in enum order are accepted.
                    // Anything outside that range is rejected as BadOutOfRange.
                    throw new MethodCallArgumentException("State", StatusCodes.BadOutOfRange);
                }

                // ensure estimate time is not misused.
                if (State == ServerState.Running)
                {
                    // A running server is not coming back at a later time, so any estimate the
                    // caller passed is cleared.
                    EstimatedReturnTime = DateTime.MinValue;
                }

                // a restart or a shutdown request results in an orderly shutdown.
                if (Restart || State == ServerState.Shutdown)
                {
                    // flag whether a restart is in progress.
                    IsRestartInProgress = Restart;

                    // change the server state and mark the server as going to be unavailable.
                    lock (m_serverObject)
                    {
                        // The published status switches to Shutdown and ServiceLevel drops to 0
                        // straight away, so clients see the pending shutdown during the countdown
                        // and not only when it ends.
                        m_serverObject.EstimatedReturnTime = EstimatedReturnTime;
                        m_serverObject.ServiceLevel = 0;

                        m_serverObject.ServerStatus.State = ServerState.Shutdown;
                        m_serverObject.ServerStatus.SecondsTillShutdown = SecondsTillShutdown;
                        m_serverObject.ServerStatus.ShutdownReason = Reason;
                    }

                    // cancel the previous timer if shutdown called multiple times.
                    if (m_shutdownTimer != null)
                    {
                        // Calling this method again replaces the earlier schedule. The old
                        // one-shot timer is disposed so that only the newest request stops the
                        // server.
                        m_shutdownTimer.Dispose();
                        m_shutdownTimer = null;
                    }
                    lock (m_serverObject)
                    {
                        // The countdown timer is cleared under the same lock its callback uses, so
                        // a tick that is running cannot touch it while it is being replaced.
                        if (m_secondsTillShutDownTimer != null)
                        {
                            m_secondsTillShutDownTimer.Dispose();
                            m_secondsTillShutDownTimer = null;
                        }
                    }

                    // close all of the connections and release all memory.
                    m_shutdownTimer = new Timer(
                        OnShutdownComplete,
                        new RequestServerStateChangeData()
                        {
                            Restart = Restart,
                            State = State,
                            EstimatedReturnTime = EstimatedReturnTime
                        },
                        (int)SecondsTillShutdown * 1000,
                        -1);

                    // start a timer for secondsTillShutDownTimer, if not 0, which
                    // counts down the seconds till the server Shutdown state.
                    if (SecondsTillShutdown > 0)
                    {
                        // A period of -1 makes the shutdown timer fire once. For example,
                        // SecondsTillShutdown = 10 fires OnShutdownComplete after 10000 ms. With 0
                        // it fires at once and no countdown timer is started.
                        m_secondsTillShutDownTimer = new Timer(
                            OnSecondsTillShutDownUpdate,
                            null,
                            1000,
                            1000);
                    }

                    // On the shutdown or restart path the method returns before the server stops.
                    // The real work happens later on the timer thread.
                    return StatusCodes.Good;
                }

                // update the server state.
                ChangeServerState(State, EstimatedReturnTime);

                // raise change event.
                ServerStateChangedEventHandler callback = ServerStateChanged;

                // The event is read into a local variable first, so a handler that unsubscribes
                // between the null check and the call cannot cause a null invocation.
                if (callback != null)
                {
                    ServerStateChangedEventArgs args = new ServerStateChangedEventArgs(this, State);

                    try
                    {
                        if (TraceBase<TraceStackModuleInfo>.IncludeInterfaceCall)
                        {
                            TraceBase<TraceStackModuleInfo>.InterfaceCall("CALL ServerStateChanged");
                        }

                        callback(this, args);
                    }
                    catch (Exception e)
                    {
                        // A failing handler is only logged. The state change has already been
                        // applied, and the method still returns Good.
                        TraceBase<TraceStackModuleInfo>.Error(e, "Unexpected error raising ServerStateChanged event.");
                    }
                    finally
                    {
                        if (TraceBase<TraceStackModuleInfo>.IncludeInterfaceCall)
                        {
                            TraceBase<TraceStackModuleInfo>.InterfaceCall("DONE ServerStateChanged");
                        }
                    }
                }

                // The non-shutdown path changes the state synchronously and raises
                // ServerStateChanged. The shutdown path raises no event here.
                return StatusCodes.Good;
            }
            finally
            {
                if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall)
                {
                    TraceBase<TraceServerModuleInfo>.InterfaceCall(
                        "<= ServerManager.RequestServerStateChange");
                }
            }
        }
        /// <summary>
        /// Called after the shutdown timer expires.
        /// </summary>
        private void OnShutdownComplete(object state)
        {
            try
            {
                // The data object is the one built when the timer was created. It carries the
                // requested state, the restart flag and the return time across to the timer
                // thread.
                RequestServerStateChangeData info = (RequestServerStateChangeData)state;

                IsRestartInProgress = info.Restart;
                Stop();

                if (info.Restart)
                {
                    // On restart the server is started again with the same Application. Any
                    // requested state other than Shutdown is then applied, so ServiceLevel and the
                    // status match that request.
                    Start(Application);

                    if (info.State != ServerState.Shutdown)
                    {
                        ChangeServerState(info.State, info.EstimatedReturnTime);
                    }
                }

                // The flag is cleared only on success. If Stop or Start throws, the catch block
                // logs the error and IsRestartInProgress keeps its earlier value.
                IsRestartInProgress = false;
            }
            catch (Exception ex)
            {
                // For an AggregateException each inner exception is logged on its own, and then
                // the wrapper is logged with the general message.
                AggregateException aex = ex as AggregateException;
                if (aex != null)
                {
                    foreach (Exception inner in aex.InnerExceptions)
                    {
                        TraceBase<TraceServerModuleInfo>.Error(inner, String.Empty);
                    }
                }

                TraceBase<TraceServerModuleInfo>.Error(
                    ex,
                    "Unexpected error stopping server.");
            }
        }

        /// <summary>
        /// Called after the second timer expires.
        /// </summary>
        private void OnSecondsTillShutDownUpdate(object state)
        {
            lock (m_serverObject)
            {
                // Runs once per second on a timer thread, decreasing the published countdown. For
                // example, starting at 3 it reads 2, 1, 0, and the timer is disposed on the tick
                // that reaches 0.
                m_serverObject.ServerStatus.SecondsTillShutdown--;

                if (m_serverObject.ServerStatus.SecondsTillShutdown == 0 &&
                    m_secondsTillShutDownTimer != null)
                {
                    m_secondsTillShutDownTimer.Dispose();
                    m_secondsTillShutDownTimer = null;
                }
            }
        }

        /// <summary>
        /// Changes the state of the server.
        /// </summary>
        protected virtual StatusCode ChangeServerState(
            ServerState state,
            DateTime estimatedReturnTime)
        {
            lock (m_serverObject)
            {
                // update service level
                switch (state)
                {
                    // Fault-like states advertise ServiceLevel 0, and Running and Test advertise
                    // 255. States not listed, such as Shutdown, leave ServiceLevel as it was.
                    case ServerState.Failed:
                    case ServerState.NoConfiguration:
                    case ServerState.Suspended:
                    case ServerState.CommunicationFault:
                        {
                            m_serverObject.ServiceLevel = 0;
                            break;
                        }

                    case ServerState.Running:
                    case ServerState.Test:
                        {
                            m_serverObject.ServiceLevel = 255;
                            break;
                        }
                }

                // update server object.
                m_serverObject.EstimatedReturnTime = estimatedReturnTime;

                m_serverObject.ServerStatus.State = state;
                // A plain state change ends any shutdown in progress on the published status, so
                // the countdown and the reason are reset.
                m_serverObject.ServerStatus.SecondsTillShutdown = 0;
                m_serverObject.ServerStatus.ShutdownReason = LocalizedText.Null;
            }

            return StatusCodes.Good;
        }
        #endregion

        #region ResendDataMethod
        /// <summary>
        /// Invokes the ResendData method.
        /// </summary>
        public StatusCode ResendData(
            RequestContext context,
            ServerModel model,
            UInt32 subscriptionId)
        {
            // try finding the subscription
            SubscriptionManager.ResendData(context, subscriptionId);

            // request the data.
            return StatusCodes.Good;
        }
        #endregion

        #region SetSubscriptionDurableMethod
        /// <summary>
        /// Invokes the SetSubscriptionDurable method.
        /// </summary>
        public StatusCode SetSubscriptionDurable(
            RequestContext context,
            ServerModel model,
            UInt32 subscriptionId,
            UInt32 lifetimeInHours,
            out UInt32 revisedLifetimeInHours)
        {
            // This method always reports BadNotImplemented and returns a revised lifetime of 0,
            // whatever the arguments are.
            revisedLifetimeInHours = 0;
            return StatusCodes.BadNotImplemented;
        }
        #endregion

        #region ApplyChanges Method
        /// <summary>
        /// Invokes the ApplyChanges method.
        /// </summary>
        public virtual StatusCode ApplyChanges(
            RequestContext context,
            ServerConfigurationModel model)
        {
            // Nothing is applied synchronously. A one-shot timer is scheduled and Good is returned
            // at once. The listeners are rebuilt about one second later on a timer thread.
            if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall)
            {
                TraceBase<TraceServerModuleInfo>.InterfaceCall(
                    "=> ServerManager.ApplyChanges");
            }

            try
            {
                // most configuration changes require the server listener to be restarted.
                // webserver endpoint changes are the exception.
                m_shutdownTimer = new Timer(
                    OnRestartListeners,
                    null,
                    (int)1 * 1000,
                    -1);

                return StatusCodes.Good;
            }
            finally
            {
                if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall)
                {
                    TraceBase<TraceServerModuleInfo>.InterfaceCall(
                        "<= ServerManager.ApplyChanges");
                }
            }
        }

        /// <summary>
        /// Called when a delay is required before changes are applied.
        /// </summary>
        private void OnRestartListeners(object state)
        {
            if (TraceBase<TraceServerModuleInfo>.IncludeProgramFlow)
            {
                TraceBase<TraceServerModuleInfo>.ProgramFlow(
                    "=> ServerManager.OnRestartListeners");
            }

            try
            {
                // cancel the timer.
                if (m_shutdownTimer != null)
                {
                    // The timer that invoked this callback is disposed here and the shared field
                    // is cleared, so a later shutdown request does not find a stale timer.
                    m_shutdownTimer.Dispose();
                    m_shutdownTimer = null;
                }

                // restart the transport listeners.
                RestartTransportListeners();
            }
            catch (Exception ex)
            {
                TraceBase<TraceServerModuleInfo>.Error(ex, "Unexpected error restarting listeners.");
            }
            finally
            {
                if (TraceBase<TraceServerModuleInfo>.IncludeProgramFlow)
                {
                    TraceBase<TraceServerModuleInfo>.ProgramFlow(
                        "<= ServerManager.OnRestartListeners");
                }
            }
        }

        /// <summary>
        /// Restarts all of the transport listeners.
        /// </summary>
        public virtual void RestartTransportListeners()
        {
            if (TraceBase<TraceServerModuleInfo>.IncludeProgramFlow)
            {
                TraceBase<TraceServerModuleInfo>.ProgramFlow(
                    "=> ServerManager.RestartTransportListeners");
            }

            try
            {
                // The list is read into a local once, so every step below works on the same list
                // instance.
                List<ITransportListener> listeners = m_listeners;

                // close any existing listeners.
                if (listeners != null)
                {
                    for (int ii = 0; ii < listeners.Count; ii++)
                    {
                        try
                        {
                            // Each listener is closed and disposed on its own. A failure is logged
                            // with the listener's type name and the loop goes on to the rest.
                            listeners[ii].Close();
                            listeners[ii].Dispose();
                        }
                        catch (Exception ex)
                        {
                            TraceBase<TraceStackModuleInfo>.Error(ex, "Unexpected error closing a listener. {0}",
                                listeners[ii].GetType().FullName);
                        }
                    }

                    // The emptied list is then filled again by CreateListener, which builds the
                    // listeners from the current Application configuration.
                    listeners.Clear();
                }

                // create a new listener.
                CreateListener(Application);
            }
            catch (Exception ex)
            {
                // Errors while restarting are logged and not rethrown. Because this runs on a
                // timer thread, an exception here would otherwise go unobserved.
                TraceBase<TraceServerModuleInfo>.Error(ex, "Unexpected error restarting listeners.");
            }
            finally
            {
                if (TraceBase<TraceServerModuleInfo>.IncludeProgramFlow)
                {
                    TraceBase<TraceServerModuleInfo>.ProgramFlow(
                        "<= ServerManager.RestartTransportListeners");
                }
            }
        }

        /// <summary>
        /// Called when a delay is required before restart is applied.
        /// </summary>
        private void OnRestart(object state, StatusCode error)
        {
            try
            {
                // Stops the server through the Stop overload, passing 5, a reason text and true.
                // Any exception is logged instead of being raised to the timer.
                Stop(5, "Server restarted by client.", true);
            }
            catch (Exception ex)
            {
                TraceBase<TraceServerModuleInfo>.Error(ex, "Unexpected error restarting server.");
            }
        }
        #endregion

        #region UpdateCertificate Method
        /// <summary>
        /// Checks that a replacement certificate is compatible with the one it replaces, and throws
        /// StatusException(BadCertificateInvalid) otherwise.
        /// </summary>
        private void CheckCertificateContent(ICertificate oldCertificate, ICertificate newCertificate)
        {
            // A changed subject is allowed only when the new distinguished name still contains a
            // Common Name. The change is then only traced.
            bool isSubjectChanged = !SecurityUtils.CompareDistinguishedName(oldCertificate.Subject, newCertificate.Subject);
            if (isSubjectChanged)
            {
                string commonName;
                if (SecurityUtils.TryGetCommonName(SecurityUtils.ParseDistinguishedName(newCertificate.SubjectName), out commonName))
                {
                    if (TraceBase<TraceServerModuleInfo>.IncludeInfo)
                    {
                        TraceBase<TraceServerModuleInfo>.Info("Certificate has new SubjectName. " + newCertificate.SubjectName);
                    }
                }
                else
                {
                    throw new StatusException(StatusCodes.BadCertificateInvalid, "Certificates SubjectName does not have a CommonName");
                }
            }

            string newApplicationUri = newCertificate.ApplicationUri;

            // The ApplicationUri must match exactly (a case-sensitive ordinal comparison). Any
            // difference rejects the new certificate whatever the subject is.
            bool isApplicationUriChanged = !string.Equals(oldCertificate.ApplicationUri, newApplicationUri);
            if (isApplicationUriChanged)
            {
                throw new StatusException(StatusCodes.BadCertificateInvalid, "The ApplicationUri of the new certificate is not correct");
            }
        }
        #endregion

    /// <summary>
    /// Invokes the UpdateCertificate method.
    /// </summary>
    public virtual StatusCode UpdateCertificate(
        RequestContext context,
        ServerConfigurationModel model,
        NodeId CertificateGroupId,
        NodeId CertificateTypeId,
        Byte[] Certificate,
        Byte[][] IssuerCertificates,
        String PrivateKeyFormat,
        Byte[] PrivateKey,
        out Boolean ApplyChangesRequired)
    {
        // The caller learns whether it must call ApplyChanges. This stays false on every path that
        // returns early or throws.
        ApplyChangesRequired = false;

        try
        {
            if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall)
            {
                TraceBase<TraceServerModuleInfo>.InterfaceCall(
                    "=> ServerManager.UpdateCertificate");
            }

            // use AppCertificate by default.
            if (NodeId.IsNull(CertificateGroupId))
            {
                // A null group id selects the default application certificate group.
                CertificateGroupId = ObjectIds.ServerConfiguration_CertificateGroups_DefaultApplicationGroup;
            }

            CertificateGroupModel certificateGroup = null;
            CertificateGroup.CertificateType certificateType = null;

            // GetCertificateGroup reports an unknown group or an unsupported type by throwing
            // MethodCallArgumentException. This method does not catch that exception, so it
            // reaches the caller.
            StatusCode result = GetCertificateGroup(CertificateGroupId, CertificateTypeId, out certificateGroup, out certificateType);

            if (result.IsBad())
            {
                return result;
            }

            // get current cert.
            ICertificate oldCertificate = null;

            using (ICertificateStore store = SecurityUtils.CreateStore(context.SecurityProvider,  certificateType.StorePath))
            {
                // The current certificate is found by its configured thumbprint, and only when one
                // is configured. The true argument asks for the private key. Without a thumbprint,
                // oldCertificate stays null.
                if (certificateType.Thumbprint != null)
                {
                    oldCertificate = store.Find(certificateType.Thumbprint, true);
                }
            }

            // update existing certificate.
            if (PrivateKey != null && PrivateKey.Length > 0)
            {
                // Path 1: the caller supplies the key. Only PFX is accepted, and the PFX is opened
                // with an empty password.
                if (PrivateKeyFormat != "PFX")
                {
                    throw new MethodCallArgumentException("PrivateKeyFormat", "The private key must be in PFX format.");
                }

                Certificate newCertificate = new Certificate(PrivateKey, String.Empty);

                // When no certificate was installed before, a supplied PFX is accepted without the
                // subject and ApplicationUri checks.
                if (oldCertificate != null)
                {
                    CheckCertificateContent(oldCertificate, newCertificate);
                }

                m_newCertificate = newCertificate;
            }
            else
            {
                // Path 2: the caller sends only a certificate, so the private key must come from
                // the certificate already installed.
                if (oldCertificate == null)
                {
                    throw new MethodCallArgumentException("CertificateTypeId", "No existing certificate. A private key must be supplied.");
                }

                ICertificate newCertificate = SecurityUtils.LoadCertificate(Certificate, false);

                CheckCertificateContent(oldCertificate, newCertificate);

                m_newCertificate = newCertificate;

                // get certificate that holds the private key.
                ICertificate certificateWithPrivateKey = oldCertificate;

                RSAParameters publicKey = PlatformUtils.GetPublicKey(m_newCertificate).ExportParameters(false);
                RSAParameters oldPublicKey = PlatformUtils.GetPublicKey(oldCertificate).ExportParameters(false);

                // The old key pair can be reused only if the new public key has the same modulus
                // and exponent. Otherwise the old certificate is dropped as the key holder.
                if (certificateWithPrivateKey != null && !(publicKey.Modulus.SequenceEqual(oldPublicKey.Modulus) && publicKey.Exponent.SequenceEqual(oldPublicKey.Exponent)))
                {
                    certificateWithPrivateKey = null;

                    // After a key mismatch, the new certificate is used as key holder only when
                    // publicKey.Equals(oldPublicKey) holds. Otherwise BadInvalidState is returned
                    // below.
                    if (m_newCertificate != null && publicKey.Equals(oldPublicKey))
                    {
                        certificateWithPrivateKey = m_newCertificate;
                        m_newCertificate = null;
                    }
                }

                if (certificateWithPrivateKey == null)
                {
                    return new StatusCode(StatusCodes.BadInvalidState, "Cannot find private key matching the new certificate.");
                }

                // update certificate with new public key and signature using existing private key.
                using (ICertificateFactory factory = SecurityProvider.CreateCertificateFactory())
                {
                    // The factory combines the new certificate with the private key of the key
                    // holder, giving a certificate that can be installed with its key.
                    m_newCertificate = factory.UpdateCertificate(m_newCertificate, certificateWithPrivateKey);
                }
            }

            // save the certificate.
            using (ICertificateStore store = SecurityUtils.CreateStore(context.SecurityProvider,  certificateType.StorePath))
            {
                if (certificateType.Thumbprint != null)
                {
                    // The old certificate is removed from the store by its thumbprint before the
                    // new one is added. The configuration then records the new thumbprint, so
                    // later lookups find the new certificate.
                    store.Remove(certificateType.Thumbprint);
                }

                store.Add(m_newCertificate, true, true, null);
                certificateType.Thumbprint = m_newCertificate.Thumbprint;
            }

            if (IssuerCertificates != null && IssuerCertificates.Length > 0)
            {
                for (int ii = 0; ii < IssuerCertificates.Length; ii++)
                {
                    // Each issuer certificate is written to the issuers store only if its
                    // thumbprint is not already in the group's trusted store, so a certificate is
                    // not kept in both stores.
                    Certificate certificate = new Certificate(IssuerCertificates[ii], true);

                    using (ICertificateStore store = SecurityUtils.CreateStore(context.SecurityProvider,  certificateGroup.Group.TrustedStoreLocation))
                    {
                        ICertificate trustedCertificate = store.Find(certificate.Thumbprint, false);

                        if (trustedCertificate == null)
                        {
                            using (ICertificateStore issuerStore = SecurityUtils.CreateStore(context.SecurityProvider,  certificateGroup.Group.IssuersStoreLocation))
                            {
                                issuerStore.Add(certificate, true, false, null);
                            }
                        }
                    }
                }
            }

            // The running application switches to the new certificate and the configuration is
            // saved. Listeners that are already open keep using the old certificate until
            // ApplyChanges restarts them.
            Application.ChangeCertificate(oldCertificate, m_newCertificate);
            Application.SaveConfiguration(true);
            ApplyChangesRequired = true;

            return StatusCodes.Good;
        }
        finally
        {
            if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall)
            {
                TraceBase<TraceServerModuleInfo>.InterfaceCall(
                    "<= ServerManager.UpdateCertificate");
            }
        }
    }

    #region Private Methods
    /// <summary>
    /// Resolves a group id and a type id into the configured group and certificate-type entry. It
    /// returns Good on success and throws for every failure.
    /// </summary>
    private StatusCode GetCertificateGroup(NodeId certificateGroupId, NodeId certificateTypeId, out CertificateGroupModel certificateGroup, out CertificateGroup.CertificateType certificateType)
    {
        // m_lock guards m_certificateGroups and its entries while the lookup runs.
        lock (m_lock)
        {
            // find the certificate group.
            if (!m_certificateGroups.TryGetValue(certificateGroupId, out certificateGroup))
            {
                throw new MethodCallArgumentException("CertificateGroupId", "The CertificateGroup is not supported by the Server.");
            }

            // use the default certificate type.
            if (NodeId.IsNull(certificateTypeId))
            {
                if (certificateGroup.CertificateTypes != null && certificateGroup.CertificateTypes.Length > 0)
                {
                    // A null type id defaults to the first type the group lists. A group with no
                    // listed types leaves the id null.
                    certificateTypeId = certificateGroup.CertificateTypes[0];
                }
            }

            // validate the certificate type. 
            certificateType = null;

            // CertificateTypes (the node ids) and Group.CertificateTypes (the configured entries)
            // are used as parallel arrays. The first configured type that the requested id is a
            // subtype of wins.
            for (int ii = 0; ii < certificateGroup.CertificateTypes.Length; ii++)
            {
                if (this.TypeManager.IsTypeOf(certificateTypeId, certificateGroup.CertificateTypes[ii]))
                {
                    certificateType = certificateGroup.Group.CertificateTypes[ii];
                    break;
                }
            }

            if (certificateType == null)
            {
                // Fallback for the abstract base types: if the group's first configured type is a
                // subtype of the requested base, that first entry is used. For example, a request
                // for ApplicationCertificateType matches a group whose first type is
                // RsaSha256ApplicationCertificateType.
                if (certificateTypeId == ObjectTypeIds.ApplicationCertificateType ||
                    certificateTypeId == ObjectTypeIds.HttpsCertificateType)
                {
                    if (this.TypeManager.IsTypeOf(certificateGroup.CertificateTypes[0], certificateTypeId))
                    {
                        certificateType = certificateGroup.Group.CertificateTypes[0];
                    }
                }
            }

            if (certificateType == null)
            {
                throw new MethodCallArgumentException("CertificateTypeId", "The Id is not allowed by the CertificateGroup.");
            }
        }

        return StatusCodes.Good;
    }
    #endregion

    #region CreateSigningRequest Method
        /// <summary>
        /// Invokes the CreateSigningRequest method.
        /// </summary>
        public virtual StatusCode CreateSigningRequest(
            RequestContext context,
            ServerConfigurationModel model,
            NodeId CertificateGroupId,
            NodeId CertificateTypeId,
            String SubjectName,
            Boolean RegeneratePrivateKey,
            Byte[] Nonce,
            out Byte[] CertificateRequest)
        {
            CertificateRequest = null;

            if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall)
            {
                TraceBase<TraceServerModuleInfo>.InterfaceCall(
                    "=> ServerManager.CreateSigningRequest");
            }

            try
            {
                // use AppCertificate by default.
                if (NodeId.IsNull(CertificateGroupId))
                {
                    // As in UpdateCertificate, a null group id selects the default application
                    // group.
                    CertificateGroupId = ObjectIds.ServerConfiguration_CertificateGroups_DefaultApplicationGroup;
                }

                CertificateGroupModel certificateGroup = null;
                CertificateGroup.CertificateType certificateType = null;

                StatusCode result = GetCertificateGroup(CertificateGroupId, CertificateTypeId, out certificateGroup, out certificateType);

                if (result.IsBad())
                {
                    return result;
                }

                // use current subject name.
                if (String.IsNullOrEmpty(SubjectName))
                {
                    // An empty subject name falls back to the configured one. A subject name the
                    // caller supplies must contain a Common Name, or the call fails with
                    // BadInvalidArgument.
                    SubjectName = certificateType.SubjectName;
                }
                else
                {
                    string commonName;
                    if (!SecurityUtils.TryGetCommonName(SecurityUtils.ParseDistinguishedName(SubjectName), out commonName))
                    {
                        throw new StatusException(StatusCodes.BadInvalidArgument, "SubjectName does not have a Common Name");
                    }
                }

                // clear any previously created certificate.
                m_newCertificate = null;

                ICertificate certificate = null;

                // check if certificate exists.
                using (ICertificateStore store = SecurityUtils.CreateStore(context.SecurityProvider,  certificateType.StorePath))
                {
                    // The existing certificate is looked up by subject and thumbprint, and the
                    // true argument asks for its private key, because that key signs the request
                    // unless a new key is generated.
                    certificate = store.Find(certificateType.SubjectName, certificateType.Thumbprint, true, null);

                    // Check, if the there is no certificate or the passed subject has priority than the configuration
                    // and if the the regeneration of the key and certificate has been requested.
                    if (certificate == null | RegeneratePrivateKey && String.IsNullOrEmpty(SubjectName))
                    {
                        SubjectName = certificateType.SubjectName;

                        // It's important to get the subject name and applications uris from existing certificates.
                        if (String.IsNullOrEmpty(SubjectName) && certificate != null)
                        {
                            SubjectName = certificate.SubjectName;
                        }
                    }

                    if (String.IsNullOrEmpty(SubjectName) && certificate != null)
                    {
                        SubjectName = certificate.SubjectName;
                    }

                    // A new key pair is made when no usable certificate exists or the caller asked
                    // for one. Otherwise the existing certificate's key signs the request.
                    if (certificate == null | RegeneratePrivateKey)
                    {
                        // create the settings for the new certificate.
                        CreateCertificateSettings settings = new CreateCertificateSettings()
                        {
                            ApplicationUri = Application.ApplicationUri,
                            SubjectName = SubjectName,
                            DomainNames = certificateType.Domains,
                            KeySize = SecurityUtils.GetPublicKeySize(certificateType.PublicKeyAlgorithm),
                            HashSizeInBits = SecurityUtils.GetHashSize(certificateType.HashAlgorithm),
                            LifetimeInMonths = 1
                        };

                        // create a new self signed certificate.
                        string tempFilePath = FilePathUtils.GetAbsoluteDirectoryPath(certificateGroup.Group.TrustedStoreLocation, new FilePathSettings() { SuppressExceptions = true }) + "\\temporary";
                        using (ICertificateFactory factory = SecurityProvider.CreateCertificateFactory())
                        {
                            // The generated self-signed certificate, with its private key, is kept
                            // in m_newCertificate as well as in the local variable used below.
                            m_newCertificate = certificate = factory.CreateCertificate(tempFilePath, settings);
                        }

                        // remove from trusted store because cert has not been used until now.
                        using (ICertificateStore newStore = SecurityUtils.CreateStore(context.SecurityProvider,  m_newCertificate.StorePath))
                        {
                            // The generated certificate is then removed from the store it was
                            // written to, by its thumbprint.
                            newStore.Remove(m_newCertificate.Thumbprint);
                        }
                    }
                }

                // create the certificate key pair.
                CertificateKeyPair certificateKeyPair = new CertificateKeyPair()
                {
                    Certificate = certificate,
                    PrivateKey = certificate.InternalCertificate.Export(System.Security.Cryptography.X509Certificates.X509ContentType.Pfx),
                    PrivateKeyFormat = "PFX"
                };

                // create the signing request.
                CreateRequestSettings requestSettings = new CreateRequestSettings()
                {
                    SubjectName = SubjectName,
                    ApplicationUri = certificate.ApplicationUri,
                    DomainNames = new List<string>(certificate.DomainNames),
                    HashSizeInBits = SecurityUtils.GetHashSize(certificateType.HashAlgorithm),
                    LifetimeInMonths = 1
                };

                using (ICertificateFactory factory = SecurityProvider.CreateCertificateFactory())
                {
                    CertificateRequest = factory.CreateCertificateRequest(certificateKeyPair, requestSettings);
                }

                return StatusCodes.Good;
            }
            finally
            {
                if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall)
                {
                    TraceBase<TraceServerModuleInfo>.InterfaceCall(
                        "<= ServerManager.CreateSigningRequest");
                }
            }
        }
        #endregion

        #region GetRejectedList Method
        /// <summary>
        /// Invokes the GetRejectedList method.
        /// </summary>
        public virtual StatusCode GetRejectedList(
            RequestContext context,
            ServerConfigurationModel model,
            out Byte[][] certificates)
        {
            // certificates is null only if reading the store throws. A missing store returns an
            // empty array and Good.
            certificates = null;

            if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall)
            {
                TraceBase<TraceServerModuleInfo>.InterfaceCall(
                    "=> ServerManager.GetRejectedList");
            }

            try
            {
                List<byte[]> rawCertificates = new List<byte[]>();

                if (Application.RejectedStore != null)
                {
                    foreach (ICertificate rejectedCertificate in Application.RejectedStore)
                    {
                        // The raw encoded bytes of each rejected certificate are returned, in the
                        // order the store enumerates them.
                        rawCertificates.Add(rejectedCertificate.GetRawData(false));
                    }
                }

                // add buffers to response.
                certificates = rawCertificates.ToArray();

                return StatusCodes.Good;
            }
            finally
            {
                if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall)
                {
                    TraceBase<TraceServerModuleInfo>.InterfaceCall(
                        "<= ServerManager.GetRejectedList");
                }
            }
        }


    /// <summary>
    /// Withdraws an earlier acceptance of a certificate thumbprint from the validator that serves
    /// the given group's trusted store.
    /// </summary>
    private void RemoveAcceptanceFromCertificateValidatorsIfRequired(string thumbprint, CertificateGroup group)
    {
        if (Application.Endpoints != null)
        {
            foreach (EndpointDescription endpoint in Application.Endpoints)
            {
                EndpointConfiguration userData = endpoint.UserData as EndpointConfiguration;

                // Endpoints are matched by their trusted store location. The first matching
                // endpoint that has its own validator handles the removal, and the method then
                // returns.
                if (userData != null && userData.TrustedCertificateStore == group.TrustedStoreLocation)
                {
                    if (userData.CertificateValidator != null)
                    {
                        userData.CertificateValidator.RemoveAcceptance(thumbprint);
                        return;
                    }
                }
            }
        }

        // If no endpoint validator matched, the acceptance is removed from the application-wide
        // validator instead.
        Application.CertificateValidator.RemoveAcceptance(thumbprint);
    }
    #endregion
    }
}
