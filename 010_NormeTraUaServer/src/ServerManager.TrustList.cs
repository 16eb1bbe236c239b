/*
 * Serves reads, writes, single-certificate adds and removals on TrustList objects by mapping each
 * request onto certificate stores. Afterwards, where shown, it closes channels and sessions whose
 * certificates are no longer accepted. Each protected or public handler wraps a private worker
 * between entry and exit interface-call traces. Each worker casts the sender to TrustListModel,
 * takes the CertificateGroupModel from its UserData, and opens the group's trusted or issuer store
 * with SecurityUtils.CreateStore. A write parses every incoming list before any store is touched
 * and returns whether anything changed, and only then does the caller check connections and
 * sessions. The file also maps request node ids to ServiceType, supplies key credential factories
 * and loads a persisted PubSub configuration.
 */
#region Using Directives

using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Security.Cryptography;

using NormeTra.UaBase;
using NormeTra.UaServer.Model;

#endregion

namespace NormeTra.UaServer
{
    /// <summary>
    /// Provides access to all servers.
    /// </summary>
    public partial class ServerManager : SessionServerBase, IServerMethods, IServerConfigurationMethods, ITraceObjectMethods
    {
        #region SessionServerBase

        /// <summary>
        /// Called to handle a write on a TrustList object.
        /// </summary>
        /// <remarks>
        /// Updates the stores.
        /// </remarks>
        private bool OnTrustListWriteInternal(object sender, WriteTrustListEventArgs e, bool isUserTrustList = false)
        {
            // A null args object and a null TrustList inside it both raise the same
            // ArgumentNullException naming "e".
            if (e == null || e.TrustList == null)
            {
                throw new ArgumentNullException(nameof(e));
            }

            // Casting a sender that is not a TrustListModel, or UserData that is not a
            // CertificateGroupModel, throws InvalidCastException before any parsing starts.
            var group = (CertificateGroupModel)((TrustListModel)sender).UserData;

            // parse the incoming lists.
            var incomingTrusted = new List<ICertificate>();
            // The four incoming lists are filled completely before any store is opened. A parse
            // failure at any index therefore aborts the whole write with every store left
            // unchanged.
            var incomingTrustedCrls = new List<ICertificateRevocationList>();

            var incomingIssuers = new List<ICertificate>();
            var incomingIssuerCrls = new List<ICertificateRevocationList>();

            // A list is parsed only when its SpecifiedLists bit is set and its array is non-null.
            // A set bit with a null or empty array leaves the incoming list empty, and the
            // reconciliation below then removes every existing certificate from that store.
            if ((e.TrustList.SpecifiedLists & (uint)TrustListMasks.TrustedCertificates) != 0 &&
                e.TrustList.TrustedCertificates != null)
            {
                for (int ii = 0; ii < e.TrustList.TrustedCertificates.Count; ii++)
                {
                    try
                    {
                        ICertificate certificate;

                        certificate = SecurityUtils.LoadCertificate(e.TrustList.TrustedCertificates[ii], false);
                        
                        // A certificate that loads but yields an empty thumbprint is dropped
                        // without error, so it neither fails the write nor reaches the store.
                        if (!string.IsNullOrEmpty(certificate.Thumbprint))
                        {
                            incomingTrusted.Add(certificate);
                        }
                    }
                    catch (Exception ex)
                    {
                        // The message carries the failing index and the exception text. Returning
                        // false makes OnTrustListWrite return before closing any channel or
                        // session.
                        e.StatusCode = new StatusCode(0x80070000,
                            "Could not parse X509 certificate (TrustedCertificates[{0}]). {1}",
                            ii,
                            ex.Message);

                        return false;
                    }
                }
            }

            if ((e.TrustList.SpecifiedLists & (uint)TrustListMasks.TrustedCrls) != 0 && e.TrustList.TrustedCrls != null)
            {
                for (int ii = 0; ii < e.TrustList.TrustedCrls.Count; ii++)
                {
                    try
                    {
                        // Trusted CRLs are parsed through the application's issuer store object
                        // even though they are written to the group's trusted store. If that
                        // issuer store is null, the resulting exception is reported here as a
                        // parse failure.
                        ICertificateRevocationList crl = Application.IssuerStore.ParseCRL(e.TrustList.TrustedCrls[ii]);

                        // A CRL whose IssuerName is null is skipped without error.
                        if (crl.IssuerName != null)
                        {
                            incomingTrustedCrls.Add(crl);
                        }
                    }
                    catch (Exception ex)
                    {
                        e.StatusCode = new StatusCode(0x80070000,
                            "Could not parse X509 CRL (TrustedCrls[{0}]). {1}",
                            ii,
                            ex.Message);

                        return false;
                    }
                }
            }

            if ((e.TrustList.SpecifiedLists & (uint)TrustListMasks.IssuerCertificates) != 0 &&
                e.TrustList.IssuerCertificates != null)
            {
                // Issuer certificates are refused before parsing when there is no issuer store or
                // its path equals the trusted store path, ignoring case. For example,
                // "C:\pki\trusted" and "c:\PKI\Trusted" count as the same path. The check reads
                // Application stores, while the writes later go to the group's store locations.
                if (Application.IssuerStore == null ||
                    string.Compare(Application.IssuerStore.StorePath, Application.TrustedStore.StorePath, StringComparison.OrdinalIgnoreCase) == 0)
                {
                    e.StatusCode = new StatusCode(0x80070000, "The application does not have a separate issuer store defined.");
                    return false;
                }

                for (int ii = 0; ii < e.TrustList.IssuerCertificates.Count; ii++)
                {
                    try
                    {
                        ICertificate certificate;

                        certificate = SecurityUtils.LoadCertificate(e.TrustList.IssuerCertificates[ii], false);

                        if (!string.IsNullOrEmpty(certificate.Thumbprint))
                        {
                            incomingIssuers.Add(certificate);
                        }
                    }
                    catch (Exception ex)
                    {
                        e.StatusCode = new StatusCode(0x80070000,
                            "Could not parse X509 certificate (IssuerCertificates[{0}]). {1}",
                            ii,
                            ex.Message);

                        return false;
                    }
                }
            }

            if ((e.TrustList.SpecifiedLists & (uint)TrustListMasks.IssuerCrls) != 0 && e.TrustList.IssuerCrls != null)
            {
                // The same separate-issuer-store rule applies to issuer CRLs, and it is checked
                // before any CRL is parsed.
                if (Application.IssuerStore == null ||
                    string.Compare(Application.IssuerStore.StorePath, Application.TrustedStore.StorePath, StringComparison.OrdinalIgnoreCase) == 0)
                {
                    e.StatusCode = new StatusCode(0x80070000, "The application does not have a separate issuer store defined.");
                    return false;
                }

                for (int ii = 0; ii < e.TrustList.IssuerCrls.Count; ii++)
                {
                    try
                    {
                        ICertificateRevocationList crl = Application.IssuerStore.ParseCRL(e.TrustList.IssuerCrls[ii]);

                        if (crl.IssuerName != null)
                        {
                            incomingIssuerCrls.Add(crl);
                        }
                    }
                    catch (Exception ex)
                    {
                        e.StatusCode = new StatusCode(0x80070000,
                            "Could not parse X509 CRL (IssuerCrls[{0}]). {1}",
                            ii,
                            ex.Message);

                        return false;
                    }
                }
            }

            // Set only when a certificate is removed or a non-empty CRL list is applied. A write
            // that only adds new certificates leaves it false, so the caller skips the channel and
            // session checks.
            var changed = false;

            // update trusted stotes.
            if (group.Group.TrustedStoreLocation != null)
            {
                // The store is disposed at the end of this block, after both certificate and CRL
                // updates for the trusted side.
                using (var store = SecurityUtils.CreateStore(SecurityProvider, group.Group.TrustedStoreLocation, false, false))
                {
                    // update the Trusted Certificates List.
                    if ((e.TrustList.SpecifiedLists & (uint)TrustListMasks.TrustedCertificates) != 0)
                    {
                        // The store's contents are copied first so that store.Remove in the next
                        // loop does not change the collection being enumerated.
                        var existingCertificates = new List<ICertificate>();
                        foreach (var certificate in store)
                        {
                            existingCertificates.Add(certificate);
                        }

                        foreach (var certificate in existingCertificates)
                        {
                            // Thumbprints are compared with ordinal, case-sensitive string
                            // equality.
                            var found = incomingTrusted.FirstOrDefault(c => c.Thumbprint == certificate.Thumbprint);

                            // check for existing certificate.
                            if (found != null)
                            {
                                // certificate already trusted
                                incomingTrusted.Remove(found);
                                // Each matched incoming certificate is taken out of
                                // incomingTrusted, so afterwards the list holds only certificates
                                // the store lacked. For example, store {A, B} and incoming {B, C}
                                // gives A removed, B kept and C added.
                                continue;
                            }

                            // delete certificate.
                            // remove acceptance from configured certificate validators
                            if (isUserTrustList)
                            {
                                // For the user-token list, only the user certificate validator
                                // drops its acceptance. If no such validator is set, the
                                // null-conditional makes this a no-op.
                                UserCertificateValidator?.RemoveAcceptance(certificate.Thumbprint);
                            }
                            else
                            {
                                // For other groups, whether and where acceptance is withdrawn is
                                // decided by RemoveAcceptanceFromCertificateValidatorsIfRequired,
                                // based on the group.
                                RemoveAcceptanceFromCertificateValidatorsIfRequired(certificate.Thumbprint, group.Group);
                            }
                            
                            // Acceptance is withdrawn before the certificate leaves the store.
                            store.Remove(certificate.Thumbprint);
                            changed = true;
                        }

                        // add new certificates to the store
                        foreach (var certificate in incomingTrusted)
                        {
                            // The Find call prevents duplicate adds when the incoming list repeats
                            // a certificate. For example, with incoming {C, C} the first C is
                            // added and the second is found and skipped. With incoming {B, B} and
                            // B already stored, one B is consumed above and the other is found
                            // here.
                            var existingCertificate = store.Find(certificate.Thumbprint, false);
                            if (existingCertificate == null)
                            {
                                store.Add(certificate, false, false, null);
                            }
                        }
                    }

                    // update the Trusted CRL List.
                    if ((e.TrustList.SpecifiedLists & (uint)TrustListMasks.TrustedCrls) != 0)
                    {
                        // All parsed CRLs go to the store in one call. With the bit set but
                        // nothing parsed, the call still runs with an empty list and changed stays
                        // false.
                        store.AddCRLs(incomingTrustedCrls, true);

                        if (incomingTrustedCrls.Count > 0)
                        {
                            changed = true;
                        }
                    }
                }
            }

            // update issuer stores.
            if (group.Group.IssuersStoreLocation != null)
            {
                // Issuer-side updates use the group's IssuersStoreLocation, opened the same way as
                // the trusted store.
                using (var store = SecurityUtils.CreateStore(SecurityProvider, group.Group.IssuersStoreLocation, false, false))
                {
                    // update the Issuer Certificates List.
                    if ((e.TrustList.SpecifiedLists & (uint)TrustListMasks.IssuerCertificates) != 0)
                    {
                        // The store is snapshotted for the same reason as on the trusted side:
                        // removals happen while iterating.
                        var existingCertificates = new List<ICertificate>();
                        foreach (ICertificate certificate in store)
                        {
                            existingCertificates.Add(certificate);
                        }

                        foreach (ICertificate certificate in existingCertificates)
                        {
                            var found = incomingIssuers.FirstOrDefault(c => c.Thumbprint == certificate.Thumbprint);

                            // check for existing certificate.
                            if (found != null)
                            {
                                // certificate already present
                                incomingIssuers.Remove(found);
                                continue;
                            }
                            
                            // delete certificate.
                            store.Remove(certificate.Thumbprint);
                            // Unlike trusted removals, issuer removals do not withdraw any
                            // validator acceptance.
                            changed = true;
                        }

                        // add new certificates to the store
                        foreach (var certificate in incomingIssuers)
                        {
                            var existingCertificate = store.Find(certificate.Thumbprint, false);
                            if (existingCertificate == null)
                            {
                                store.Add(certificate, false, false, null);
                            }
                        }
                    }

                    // update the issuers CRL List.
                    if ((e.TrustList.SpecifiedLists & (uint)TrustListMasks.IssuerCrls) != 0)
                    {
                        // As with trusted CRLs, an empty issuer CRL list is passed in but does not
                        // count as a change.
                        store.AddCRLs(incomingIssuerCrls, true);

                        if (incomingIssuerCrls.Count > 0)
                        {
                            changed = true;
                        }
                    }
                }
            }

            // Good and RestartRequired false are set on every path that gets this far, including
            // when nothing changed. Failure paths return earlier with their own error status.
            e.StatusCode = StatusCode.Good;
            e.RestartRequired = false;

            // The return value tells the caller whether to re-check live connections and sessions,
            // not whether the write succeeded; success is carried in e.StatusCode.
            return changed;
        }

        /// <summary>
        /// Called to handle a write on a TrustList object.
        /// </summary>
        protected virtual void OnTrustListWrite(object sender, WriteTrustListEventArgs e)
        {
            // The entry trace is written only when interface-call tracing is enabled, and the
            // finally block pairs it with an exit trace.
            if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall) {
                TraceBase<TraceServerModuleInfo>.InterfaceCall("=> ServerManager.OnTrustListWrite"); }
            // The finally block writes the exit trace even when the worker throws, for example on
            // a bad sender cast.
            try
            {
                // Update the stores.
                if (!OnTrustListWriteInternal(sender, e))
                {
                    // The worker returns false both on a parse failure and on a write with no
                    // removals or applied CRLs. Only on true are transport channels closed first
                    // and then sessions with untrusted transport certificates.
                    return;
                }

                // Check if there are open connections with the transport certificate no longer trusted and close them
                CloseChannelsWithUntrustedTransportCertificate();

                // Check if there are open sessions with invalid certificates and close them
                CloseSessionsWithUntrustedTransportCertificates("write TrustList");
            }
            finally
            {
                if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall) {
                    TraceBase<TraceServerModuleInfo>.InterfaceCall("<= ServerManager.OnTrustListWrite"); }
            }
        }

        /// <summary>
        /// Closes the connections that have been opened with transport certificates that are no longer valid or trusted.
        /// </summary>
        private void CloseChannelsWithUntrustedTransportCertificate()
        {
            // Each transport listener decides for itself which of its connections no longer have a
            // trusted certificate.
            foreach (ITransportListener listener in TransportListeners)
            {
                listener.CloseConnectionsWithUntrustedTransportCertificates();
            }
        }

        /// <summary>
        /// Closes the specified sessions.
        /// </summary>
        /// <param name="sessionsToClose">The sessions to close.</param>
        /// <param name="trace">The trace string.</param>
        internal void CloseSessions(IList<Session> sessionsToClose, string trace)
        {
            // Sessions are closed one at a time. An exception on one is logged and the loop goes
            // on to the next.
            foreach (var session in sessionsToClose)
            {
                try
                {
                    if (TraceBase<TraceServerModuleInfo>.IncludeInfo)
                    {
                        // The trace argument is appended to the info line, for example "Close
                        // Session {id} after write TrustList."
                        TraceBase<TraceServerModuleInfo>.Info($"Close Session {session.Id} after {trace}.");
                    }

                    // update the diagnostics.
                    lock (m_diagnostics)
                    {
                        // The session count is decremented under the diagnostics lock before
                        // SessionClosed runs. If SessionClosed throws, the count has already been
                        // lowered.
                        m_diagnostics.ServerDiagnosticsSummary.CurrentSessionCount--;
                    }

                    SessionClosed(session, true);
                }
                catch (Exception e)
                {
                    TraceBase<TraceServerModuleInfo>.Error(e, "Unexpected error closing session.");
                }
            }
        }

        /// <summary>
        /// Closes all of the sessions that have invalid certificates.
        /// </summary>
        private void CloseSessionsWithUntrustedTransportCertificates(string trace)
        {
            // check currently active sessions.
            var sessionsToClose = SessionManager.GetSessionsWithUntrustedTransportCertificates();

            // The sessions to close come from SessionManager, and the trace text names the
            // triggering operation in each log line.
            CloseSessions(sessionsToClose, trace);
        }

        /// <summary>
        /// Called to handle a write on the UserCertificates TrustList object.
        /// </summary>
        protected virtual void OnUserCertificateTokenTrustListWrite(object sender, WriteTrustListEventArgs e)
        {
            if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall) {
                TraceBase<TraceServerModuleInfo>.InterfaceCall("=> ServerManager.OnUserCertificateTokenTrustListWrite"); }
            try
            {
                // Update the store.
                if (!OnTrustListWriteInternal(sender, e, true))
                {
                    return;
                }

                // Check if there are open sessions with invalid certificates and close them
                var sessionsToClose = SessionManager.GetSessionsWithInvalidCertificateUserToken();
                // For the user-token list, only sessions whose certificate user token is now
                // invalid are closed. Transport channels are not examined.
                CloseSessions(sessionsToClose, "write TrustList of DefaultUserTokenGroup");
            }
            finally
            {
                if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall) {
                    TraceBase<TraceServerModuleInfo>.InterfaceCall("<= ServerManager.OnUserCertificateTokenTrustListWrite"); }
            }
        }

        /// <summary>
        /// Called to handle a read on a TrustList object.
        /// </summary>
        private void OnTrustListReadInternal(object sender, ReadTrustListEventArgs e)
        {
            // Only the args object is checked; a null or wrong-type sender fails at the cast
            // below.
            if (e == null)
            {
                throw new ArgumentNullException(nameof(e));
            }

            var group = (CertificateGroupModel)((TrustListModel)sender).UserData;
            TrustListDataType trustList = new TrustListDataType();

            // The requested masks are echoed in SpecifiedLists even when a store location is null.
            // In that case the matching lists come back empty rather than being omitted.
            trustList.SpecifiedLists = (uint)e.Masks;

            // read the trusted stores.
            if (group.Group.TrustedStoreLocation != null)
            {
                using (var store = SecurityUtils.CreateStore(SecurityProvider, group.Group.TrustedStoreLocation, false, false))
                {
                    // Each of the four lists is filled only when its mask bit is set, so
                    // unrequested lists stay empty.
                    if (((uint)e.Masks & (uint)TrustListMasks.TrustedCertificates) != 0)
                    {
                        foreach (var certificate in store)
                        {
                            // Certificates are returned as raw encoded bytes, so the reader
                            // receives encoded data rather than parsed objects.
                            trustList.TrustedCertificates.Add(certificate.GetRawData(false));
                        }
                    }

                    if (((uint)e.Masks & (uint)TrustListMasks.TrustedCrls) != 0)
                    {
                        var crls = store.GetCRLs(null);
                        foreach (var crl in crls)
                        {
                            // Each CRL is returned as its raw encoded bytes.
                            trustList.TrustedCrls.Add(crl.RawData);
                        }
                    }
                }
            }

            // read the issuer stores.
            if (group.Group.IssuersStoreLocation != null)
            {
                // The issuer store is opened on its own and disposed after both issuer lists are
                // read.
                using (var store = SecurityUtils.CreateStore(
                    SecurityProvider,
                    group.Group.IssuersStoreLocation,
                    false,
                    false))
                {
                    if (((uint)e.Masks & (uint)TrustListMasks.IssuerCertificates) != 0)
                    {
                        foreach (var certificate in store)
                        {
                            trustList.IssuerCertificates.Add(certificate.GetRawData(false));
                        }
                    }

                    if (((uint)e.Masks & (uint)TrustListMasks.IssuerCrls) != 0)
                    {
                        var crls = store.GetCRLs(null);

                        foreach (var crl in crls)
                        {
                            trustList.IssuerCrls.Add(crl.RawData);
                        }
                    }
                }
            }

            // set the output parameters.
            e.StatusCode = StatusCode.Good;
            // The result is assigned only after both stores have been read. An exception from a
            // store propagates and leaves e.TrustList unassigned.
            e.TrustList = trustList;
        }

        /// <summary>
        /// Called to handle a read on a TrustList object.
        /// </summary>
        protected virtual void OnTrustListRead(object sender, ReadTrustListEventArgs e)
        {
            if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall) {
                TraceBase<TraceServerModuleInfo>.InterfaceCall("=> ServerManager.OnTrustListRead"); }
            try
            {
                // The standard read delegates to the shared worker without any further processing.
                OnTrustListReadInternal(sender, e);
            }
            finally
            {
                if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall) {
                    TraceBase<TraceServerModuleInfo>.InterfaceCall("<= ServerManager.OnTrustListRead"); }
            }
        }

        /// <summary>
        /// Called to handle a read on the UserCertificates TrustList object.
        /// </summary>
        protected virtual void OnUserCertificateTokenTrustListRead(object sender, ReadTrustListEventArgs e)
        {
            if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall) {
                TraceBase<TraceServerModuleInfo>.InterfaceCall("=> ServerManager.OnUserCertificateTokenTrustListRead"); }
            try
            {
                // The user-token read uses the same worker as the standard read, since reading
                // needs no validator-specific handling.
                OnTrustListReadInternal(sender, e);
            }
            finally
            {
                if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall) {
                    TraceBase<TraceServerModuleInfo>.InterfaceCall("<= ServerManager.OnUserCertificateTokenTrustListRead"); }
            }
        }

        /// <summary>
        /// Called to handle a AddCertificate method call on a TrustList object.
        /// </summary>
        /// <remarks>
        /// Assumes that the certificate is good and write it to the store.
        /// The certificate will be rejected by the validator, when a connection or session uses an invalid certificate.
        /// </remarks>
        private void OnTrustListAddCertificateInternal(object sender, CertificateAddedEventArgs e)
        {
            // Only the args object is checked; the sender cast below can still throw.
            if (e == null)
            {
                throw new ArgumentNullException(nameof(e));
            }

            var group = (CertificateGroupModel)((TrustListModel)sender).UserData;

            // IsTrusted selects the target store. If the matching location is null, nothing is
            // written and no error is reported.
            if (e.IsTrusted && group.Group.TrustedStoreLocation != null)
            {
                // add certificate to store and remove it from the rejected store
                using (var store = SecurityUtils.CreateStore(SecurityProvider, group.Group.TrustedStoreLocation, false, false))
                {
                    store.Add(e.Certificate, true, false, null);
                    // After the certificate is trusted, it is taken out of the application's
                    // rejected store, so the same thumbprint is not left listed as both trusted
                    // and rejected.
                    Application.RejectedStore.Remove(e.Certificate.Thumbprint);
                }
            }
            else if (!e.IsTrusted && group.Group.IssuersStoreLocation != null)
            {
                using (var store = SecurityUtils.CreateStore(SecurityProvider, group.Group.IssuersStoreLocation, false, false))
                {
                    // Issuer additions leave the rejected store untouched.
                    store.Add(e.Certificate, true, false, null);
                }
            }
        }

        /// <summary>
        /// Called to handle a AddCertificate method call on a TrustList object.
        /// </summary>
        public virtual void OnTrustListAddCertificate(object sender, CertificateAddedEventArgs e)
        {
            if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall) {
                TraceBase<TraceServerModuleInfo>.InterfaceCall("=> ServerManager.OnTrustListAddCertificate"); }
            try
            {
                // Unlike removal, adding a certificate is not followed by any channel or session
                // check.
                OnTrustListAddCertificateInternal(sender, e);
            }
            finally
            {
                if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall) {
                    TraceBase<TraceServerModuleInfo>.InterfaceCall("<= ServerManager.OnTrustListAddCertificate"); }
            }
        }

        /// <summary>
        /// Called to handle a AddCertificate method call on a TrustList object.
        /// </summary>
        public virtual void OnUserCertificateTokenTrustListAddCertificate(object sender, CertificateAddedEventArgs e)
        {
            if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall) {
                TraceBase<TraceServerModuleInfo>.InterfaceCall("=> ServerManager.OnUserCertificateTokenTrustListAddCertificate"); }
            try
            {
                // The user-token add uses the same worker, which takes no user-list flag; the
                // result is identical to the standard add.
                OnTrustListAddCertificateInternal(sender, e);
            }
            finally
            {
                if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall) {
                    TraceBase<TraceServerModuleInfo>.InterfaceCall("<= ServerManager.OnUserCertificateTokenTrustListAddCertificate"); }
            }
        }

        /// <summary>
        /// Called to handle a RemoveCertificate method call on a TrustList object.
        /// </summary>
        private void OnTrustListRemoveCertificateInternal(object sender, RemoveCertificateEventArgs e, bool isUserTrustList = false)
        {
            var group = (CertificateGroupModel)((TrustListModel)sender).UserData;

            // As with adds, IsTrusted selects the store, and a null location for that side makes
            // the call do nothing.
            if (e.IsTrusted && group.Group.TrustedStoreLocation != null)
            {
                using (var store = SecurityUtils.CreateStore(SecurityProvider, group.Group.TrustedStoreLocation, false, false))
                {
                    if (isUserTrustList)
                    {
                        // Acceptance is withdrawn only on the trusted branch, and before the
                        // certificate is removed from the store.
                        UserCertificateValidator?.RemoveAcceptance(e.Thumbprint);
                    }
                    else
                    {
                        RemoveAcceptanceFromCertificateValidatorsIfRequired(e.Thumbprint, group.Group);
                    }

                    store.Remove(e.Thumbprint);
                }
            }
            else if (!e.IsTrusted && group.Group.IssuersStoreLocation != null)
            {
                using (var store = SecurityUtils.CreateStore(SecurityProvider, group.Group.IssuersStoreLocation, false, false))
                {
                    // Issuer removals withdraw no validator acceptance.
                    store.Remove(e.Thumbprint);
                }
            }
        }

        /// <summary>
        /// Called to handle a RemoveCertificate method call on a TrustList object.
        /// </summary>
        public virtual void OnTrustListRemoveCertificate(object sender, RemoveCertificateEventArgs e)
        {
            if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall) {
                TraceBase<TraceServerModuleInfo>.InterfaceCall("=> ServerManager.OnTrustListRemoveCertificate"); }
            try
            {
                // The checks after removal run unconditionally, even if the thumbprint was never
                // in the store. Channels are closed before sessions.
                OnTrustListRemoveCertificateInternal(sender, e);

                // Close connections with an invalid certificate.
                CloseChannelsWithUntrustedTransportCertificate();

                // Close sessions with an invalid certificate.
                CloseSessionsWithUntrustedTransportCertificates("remove certificate from TrustList");
            }
            finally
            {
                if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall) {
                    TraceBase<TraceServerModuleInfo>.InterfaceCall("<= ServerManager.OnTrustListRemoveCertificate"); }
            }
        }

        /// <summary>
        /// Called to handle a RemoveCertificate method call on a TrustList object.
        /// </summary>
        public virtual void OnUserCertificateTokenTrustTrustListRemoveCertificate(object sender, RemoveCertificateEventArgs e)
        {
            if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall) {
                TraceBase<TraceServerModuleInfo>.InterfaceCall("=> ServerManager.OnUserCertificateTokenTrustTrustListRemoveCertificate"); }
            try
            {
                // Passing true limits acceptance removal to the user certificate validator.
                OnTrustListRemoveCertificateInternal(sender, e, true);

                // Close sessions with an invalid certificate.
                var sessionsToClose = SessionManager.GetSessionsWithInvalidCertificateUserToken();
                // Only sessions with now-invalid certificate user tokens are closed; transport
                // connections are left open.
                CloseSessions(sessionsToClose, "remove certificate from TrustList of DefaultUserTokenGroup");
            }
            finally
            {
                if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall) {
                    TraceBase<TraceServerModuleInfo>.InterfaceCall("<= ServerManager.OnUserCertificateTokenTrustTrustListRemoveCertificate"); }
            }
        }

        #endregion
        #region IServerConfigurationMethods Members

        /// <summary>
        /// Converts a node id to a service type.
        /// </summary>
        private static ServiceType ToServiceType(ExpandedNodeId nodeId)
        {
            // Only numeric ids in namespace 0 can match. Every other id maps to Unknown without
            // inspecting the identifier.
            if (nodeId.NamespaceIndex != 0 || nodeId.IdType != IdType.Numeric)
            {
                return ServiceType.Unknown;
            }

            // The numeric identifier is compared against the DataTypes constants for each
            // service's request type.
            switch ((uint)nodeId.Identifier)
            {
                case DataTypes.FindServersRequest: return ServiceType.FindServers;
                case DataTypes.GetEndpointsRequest: return ServiceType.GetEndpoints;
                case DataTypes.CreateSessionRequest: return ServiceType.CreateSession;
                case DataTypes.ActivateSessionRequest: return ServiceType.ActivateSession;
                case DataTypes.CloseSessionRequest: return ServiceType.CloseSession;
                case DataTypes.CancelRequest: return ServiceType.Cancel;
                case DataTypes.ReadRequest: return ServiceType.Read;
                case DataTypes.HistoryReadRequest: return ServiceType.HistoryRead;
                case DataTypes.WriteRequest: return ServiceType.Write;
                case DataTypes.HistoryUpdateRequest: return ServiceType.HistoryUpdate;
                case DataTypes.CallRequest: return ServiceType.Call;
                case DataTypes.CreateMonitoredItemsRequest: return ServiceType.CreateMonitoredItems;
                case DataTypes.ModifyMonitoredItemsRequest: return ServiceType.ModifyMonitoredItems;
                case DataTypes.SetMonitoringModeRequest: return ServiceType.SetMonitoringMode;
                case DataTypes.SetTriggeringRequest: return ServiceType.SetTriggering;
                case DataTypes.DeleteMonitoredItemsRequest: return ServiceType.DeleteMonitoredItems;
                case DataTypes.CreateSubscriptionRequest: return ServiceType.CreateSubscription;
                case DataTypes.ModifySubscriptionRequest: return ServiceType.ModifySubscription;
                case DataTypes.SetPublishingModeRequest: return ServiceType.SetPublishingMode;
                case DataTypes.PublishRequest: return ServiceType.Publish;
                case DataTypes.RepublishRequest: return ServiceType.Republish;
                case DataTypes.TransferSubscriptionsRequest: return ServiceType.TransferSubscriptions;
                case DataTypes.DeleteSubscriptionsRequest: return ServiceType.DeleteSubscriptions;
                case DataTypes.AddNodesRequest: return ServiceType.AddNodes;
                case DataTypes.AddReferencesRequest: return ServiceType.AddReferences;
                case DataTypes.DeleteNodesRequest: return ServiceType.DeleteNodes;
                case DataTypes.DeleteReferencesRequest: return ServiceType.DeleteReferences;
                case DataTypes.BrowseRequest: return ServiceType.Browse;
                case DataTypes.BrowseNextRequest: return ServiceType.BrowseNext;
                case DataTypes.TranslateBrowsePathsToNodeIdsRequest: return ServiceType.TranslateBrowsePathsToNodeIds;
                case DataTypes.QueryFirstRequest: return ServiceType.QueryFirst;
                case DataTypes.QueryNextRequest: return ServiceType.QueryNext;
                case DataTypes.RegisterNodesRequest: return ServiceType.RegisterNodes;
                case DataTypes.UnregisterNodesRequest: return ServiceType.UnregisterNodes;
            }

            // Numeric namespace-0 ids that match no request type also yield Unknown.
            return ServiceType.Unknown;
        }
        #endregion
        #region Overridden Methods

        #region KeyCredentialManagement
        /// <summary>
        /// Gets the key credential provider.
        /// </summary>
        /// <value>The key credential provider.</value>
        public IKeyCredentialProvider KeyCredentialProvider => m_keyCredentialProvider;
        #endregion
        #endregion
        #region Protected Methods

        #region KeyCredentialManagement

        /// <summary>
        /// Returns the key credential store.
        /// </summary>
        /// <returns>The key credential store object.</returns>
        protected virtual IKeyCredentialStore CreateKeyCredentialStore()
        {
            // The base implementation supplies no key credential store. A derived class overrides
            // this method to supply one.
            if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall) {
                TraceBase<TraceServerModuleInfo>.InterfaceCall("=> ServerManager.CreateKeyCredentialStore"); }
            try
            {
                return null;
            }
            finally
            {
                if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall) {
                    TraceBase<TraceServerModuleInfo>.InterfaceCall("<= ServerManager.CreateKeyCredentialStore"); }
            }
        }

        /// <summary>
        /// Returns the key credential provider.
        /// </summary>
        protected virtual IKeyCredentialProvider CreateKeyCredentialProvider()
        {
            // Without a key credential configuration, no provider is created.
            if (m_keyCredentialConfiguration == null)
            {
                return null;
            }

            // The adapter receives both the configuration and the stored synchronization context.
            return new KeyCredentialProviderAdapter(m_keyCredentialConfiguration, m_synchronizationContext);
        }
        #endregion
        #region PubSub

        /// <summary>
        /// Loads the PubSub configuration from the persistence file.
        /// </summary>
        protected virtual PubSubConfiguration2DataType LoadPubSubConfiguration()
        {
            if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall) {
                TraceBase<TraceServerModuleInfo>.InterfaceCall("=> ServerManager.LoadPubSubConfiguration"); }
            string filePath = m_pubSubConfigurationFile;

            // A null path and a missing file both return null quietly, without the warning logged
            // below.
            if (filePath == null || !File.Exists(filePath))
            {
                return null;
            }

            // Exceptions from loading or decoding the file are not caught here and propagate to
            // the caller. The finally block still writes the exit trace.
            try
            {
                // The file is decoded with the server's message context.
                var value = UABinaryFileDataType.Load(filePath, m_messageContext);

                // The file's value must be an ExtensionObject whose body is a
                // PubSubConfiguration2DataType; any other content falls through to the warning.
                if (value.Body.Value is ExtensionObject extension)
                {
                    if (extension.Body is PubSubConfiguration2DataType configuration)
                    {
                        return configuration;
                    }
                }

                // A file that exists but holds another type logs a warning and returns null, which
                // callers receive the same way as a missing file.
                TraceBase<TraceServerModuleInfo>.Warning("The PubSub persistence file '" + filePath + "', does not contain a PubSubConfiguration2DataType.");
                return null;
            }
            finally
            {
                if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall) {
                    TraceBase<TraceServerModuleInfo>.InterfaceCall("<= ServerManager.LoadPubSubConfiguration"); }
            }
        }
        #endregion
        #endregion
    }
}
