/*
 * Finishes service requests and keeps the server registered with a discovery server. For queries,
 * BeginQueryNext restores a session continuation point and starts the next step on its query
 * manager. The QueryFirst and QueryNext callbacks store the updated point back in the session,
 * fill the response and pass it to OnAsyncRequestComplete, or to OnAsyncRequestError if building
 * the response throws. The completion and error handlers stamp a fresh response header, either
 * schedule the response or complete it at once, and update session statistics. Failures are turned
 * into status codes by TranslateException, and rejected-request counters in m_diagnostics are
 * updated under a lock. OnRegisterServer picks a discovery endpoint, registers, and reschedules
 * itself on m_registrationTimer with exponential backoff after failures.
 */
using System;
using System.Collections.Generic;
using System.Collections;
using System.IO;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using System.Linq;
using NormeTra.UaBase;
using NormeTra.UaServer.Model;

namespace NormeTra.UaServer
{
    /// <summary>
    /// A class which manages requests from sessions and subscriptions.
    /// </summary>
    public partial class ServerManager :
        SessionServerBase,
        IServerMethods,
        IServerConfigurationMethods,
        ITraceObjectMethods
    {
        #region Private Methods - QueryFirst

        /// <summary>
        /// Callback from the query manager once the first batch of a query is ready; callbackData
        /// is expected to be the QueryAsyncRequestData that carries the request context and the
        /// incoming request.
        /// </summary>
        private void OnQueryFirstComplete(
            QueryHandle operationHandle,
            Object callbackData,
            QueryDataSetCollection queryDataSets,
            QueryContinuationPoint continuationPoint,
            ParsingResultCollection parsingResults,
            ContentFilterResult filterResult,
            bool doNotBlockThread)
        {
            Utils.ProgramFlow("=> ServerManager.OnQueryFirstComplete");
            var operationData = callbackData as QueryAsyncRequestData;

            // A request cancelled by the client gets no response and no RequestComplete call; this
            // check sits outside the try, so that path sends nothing.
            if (operationData.Context.OperationStatus == StatusCodes.BadRequestCancelledByClient)
            {
                return;
            }

            // handle error.
            try
            {
                bool hasDiagnostics = false;

                if (parsingResults != null)
                {
                    // Null parsing results are replaced by a Good entry, so the response holds no
                    // null elements and the StatusCode projection passed to CreateDiagnostics
                    // cannot meet a null entry.
                    for (int ii = 0; ii < parsingResults.Count; ii++)
                    {
                        if (parsingResults[ii] == null)
                        {
                            parsingResults[ii] = new ParsingResult() { StatusCode = StatusCodes.Good };
                        }

                        // One entry carrying diagnostics is enough to build a diagnostics
                        // collection; when none do, DiagnosticInfos stays null.
                        if (parsingResults[ii].StatusCode.Diagnostics != null)
                        {
                            hasDiagnostics = true;
                        }
                    }
                }

                DiagnosticInfoCollection diagnostics = null;

                if (hasDiagnostics)
                {
                    // The collection overload returns one entry per parsing result in the same
                    // order, or null when the request's masks ask for no operation diagnostics.
                    diagnostics = CreateDiagnostics(operationData.Context, parsingResults.Select(c => c.StatusCode));
                }

                // The point is kept in the session so a later QueryNext can restore it from the id
                // bytes sent to the client; a null point means the query produced no more data.
                if (continuationPoint != null)
                {
                    operationData.Context.Session.SaveQueryContinuationPoint(continuationPoint);
                }

                // ContinuationPoint carries the point's Id as bytes; BeginQueryNext hands exactly
                // these bytes to RestoreQueryContinuationPoint.
                var response = new QueryFirstResponse()
                {
                    ContinuationPoint = continuationPoint?.Id.ToByteArray(),
                    QueryDataSets = queryDataSets,
                    ParsingResults = parsingResults,
                    DiagnosticInfos = diagnostics,
                    FilterResult = filterResult
                };

                // The response must be set before completion, because OnAsyncRequestComplete reads
                // its ServiceResult and then replaces its header.
                operationData.Incoming.Response = response;

                OnAsyncRequestComplete(operationData.Context, operationData.Incoming, doNotBlockThread);
            }
            catch (Exception e)
            {
                // Any exception while building or sending the response becomes a ServiceFault
                // through the error handler, with the same doNotBlockThread choice.
                OnAsyncRequestError(operationData.Context, operationData.Incoming, doNotBlockThread, e);
            }
            finally
            {
                Utils.InterfaceCall("<= ServerManager.OnQueryFirstComplete");
            }
        }
        #endregion

        #region Private Methods - QueryNext

        /// <summary>
        /// Starts the next step of a query from a client-supplied continuation point; the result
        /// arrives later in OnQueryNextComplete. Exceptions thrown here are not caught and reach
        /// the caller, which is responsible for reporting them.
        /// </summary>
        public virtual void BeginQueryNext(RequestContext context, IEndpointIncomingRequest incoming)
        {
            Utils.InterfaceCall("=> ServerManager.BeginQueryNext");

            try
            {
                // A request of another type makes this cast throw InvalidCastException.
                var request = (QueryNextRequest)incoming.Request;

                // A null or zero-length continuation point means there is nothing to continue, so
                // BadNothingToDo is raised before the session is consulted.
                if (request.ContinuationPoint == null || request.ContinuationPoint.Length == 0)
                {
                    throw new StatusException(StatusCodes.BadNothingToDo);
                }

                QueryAsyncRequestData requestData = new QueryAsyncRequestData()
                {
                    Context = context,
                    Incoming = incoming
                };

                // The session maps the byte id back to its stored point; a null result is reported
                // as BadContinuationPointInvalid.
                QueryContinuationPoint continuationPoint = context.Session.RestoreQueryContinuationPoint(request.ContinuationPoint);

                if (continuationPoint == null)
                {
                    throw new StatusException(StatusCodes.BadContinuationPointInvalid);
                }

                // The query manager that owns the point does the work; ReleaseContinuationPoint is
                // passed through unchanged, and requestData comes back as callbackData in the
                // completion callback. A bad status returned immediately is raised as an
                // exception.
                StatusCode error = continuationPoint.QueryManager.BeginQuery(context, continuationPoint, request.ReleaseContinuationPoint, OnQueryNextComplete, requestData);

                if (StatusCode.IsBad(error))
                {
                    throw new StatusException(error);
                }
            }
            finally
            {
                Utils.InterfaceCall("<= ServerManager.BeginQueryNext");
            }
        }

        /// <summary>
        /// Same flow as the QueryFirst callback, but the response carries only the revised
        /// continuation point and the data sets, with no parsing results, filter result or
        /// diagnostics.
        /// </summary>
        private void OnQueryNextComplete(
            QueryHandle operationHandle,
            Object callbackData,
            QueryDataSetCollection queryDataSets,
            QueryContinuationPoint continuationPoint,
            ParsingResultCollection parsingResults,
            ContentFilterResult filterResult,
            bool doNotBlockThread)
        {
            Utils.ProgramFlow("=> ServerManager.OnQueryNextComplete");

            var operationData = callbackData as QueryAsyncRequestData;

            if (operationData.Context.OperationStatus == StatusCodes.BadRequestCancelledByClient)
            {
                return;
            }

            // handle error.
            try
            {
                // Storing the revised point again lets the client continue further; when it is
                // null, RevisedContinuationPoint is null and the query is finished for the client.
                if (continuationPoint != null)
                {
                    operationData.Context.Session.SaveQueryContinuationPoint(continuationPoint);
                }

                var response = new QueryNextResponse()
                {
                    RevisedContinuationPoint = continuationPoint?.Id.ToByteArray(),
                    QueryDataSets = queryDataSets,
                };

                operationData.Incoming.Response = response;

                OnAsyncRequestComplete(operationData.Context, operationData.Incoming, doNotBlockThread);
            }
            catch (Exception e)
            {
                OnAsyncRequestError(operationData.Context, operationData.Incoming, doNotBlockThread, e);
            }
            finally
            {
                Utils.InterfaceCall("<= ServerManager.OnQueryNextComplete");
            }
        }
        #endregion

        #region Private Methods

        /// <summary>
        /// Causes the node managers to evaluate their namespace metadata.
        /// </summary>
        private void EvaluateNamespaceMetaDataType()
        {
            if (Utils.IncludeInterfaceCall)
            {
                Utils.InterfaceCall("=> ServerManager.EvaluateNamespaceMetaDataType");
            }

            try
            {
                // Node managers are visited by consecutive namespace index starting at 0, and the
                // walk stops at the first index where FindNodeManager returns null, so managers
                // after a gap are not reached.
                ushort ii = 0;
                var manager = RootNodeManager.FindNodeManager(ii);

                while (manager != null)
                {
                    // Managers that are not BaseNodeManager are skipped, but the walk continues to
                    // the next index.
                    var nodeManager = manager as BaseNodeManager;

                    if (nodeManager != null)
                    {
                        nodeManager.EvaluateNamespaceMetaData();
                    }

                    manager = RootNodeManager.FindNodeManager(++ii);
                }
            }
            finally
            {
                if (Utils.IncludeInterfaceCall)
                {
                    Utils.InterfaceCall("<= ServerManager.EvaluateNamespaceMetaDataType");
                }
            }
        }

        /// <summary>
        /// Causes the node managers to evaluate their role permissions.
        /// </summary>
        private void EvaluateRolePermissions()
        {
            if (Utils.IncludeInterfaceCall)
            {
                Utils.InterfaceCall("=> ServerManager.EvaluateRolePermissions");
            }
            try
            {
                // Same index walk as the namespace metadata pass: from 0 up to the first index
                // with no node manager, calling each BaseNodeManager in turn.
                ushort ii = 0;
                var manager = RootNodeManager.FindNodeManager(ii);

                while (manager != null)
                {
                    var nodeManager = manager as BaseNodeManager;

                    if (nodeManager != null)
                    {
                        nodeManager.EvaluateRolePermissions();
                    }

                    manager = RootNodeManager.FindNodeManager(++ii);
                }
            }
            finally
            {
                if (Utils.IncludeInterfaceCall)
                {
                    Utils.InterfaceCall("<= ServerManager.EvaluateRolePermissions");
                }
            }
        }
        #endregion

        /// <summary>
        /// Reports an event to be stored in the event history database.
        /// </summary>
        /// <param name="e">The e.</param>
        public void ReportEvent(GenericEvent e)
        {
            // Passes null as the notifier id; the two overloads differ in that argument alone.
            RootNodeManager.ReportEvent(null, e);
        }

        /// <summary>
        /// Reports an event with a specific notifier for a parent object to be stored in the event history database.
        /// </summary>
        /// <param name="notifierId">The notifier id.</param>
        /// <param name="e">The e.</param>
        public void ReportEvent(NodeId notifierId, GenericEvent e)
        {
            RootNodeManager.ReportEvent(notifierId, e);
        }

        /// <summary>
        /// Called when the RootNodeManager is started.
        /// </summary>
        protected virtual void OnRootNodeManagerStarted(RootNodeManager nodeManager)
        {
        }

        /// <summary>
        /// Called when the SessionManager is started.
        /// </summary>
        protected virtual void OnSessionManagerStarted(SessionManager sessionManager)
        {
        }

        /// <summary>
        /// Called when the SubscriptionManager is started.
        /// </summary>
        protected virtual void OnSubscriptionManagerStarted(SubscriptionManager subscriptionManager)
        {
        }

        #region Overridable Methods
        /// <summary>
        /// When overridden in a derived class, creates the context for the request.
        /// </summary>
        /// <param name="requestHeader">The request header.</param>
        /// <param name="context">The request context.</param>
        /// <param name="requestType">Type of the request.</param>
        /// <param name="channelContext">The channel context.</param>
        /// <returns></returns>
        protected virtual RequestContext CreateRequestContext(
            RequestHeader requestHeader,
            IEndpointIncomingRequest incoming,
            ServiceType requestType,
            SecureChannelContext channelContext)
        {
            // Order matters: the header is validated first, then a stopped server is rejected with
            // BadServerHalted, and the session manager builds the context last.
            if (Utils.IncludeInterfaceCall)
            {
                Utils.InterfaceCall("VALIDATE[{1}] {0}", requestType, requestHeader.RequestHandle);
            }

            // validate request header.
            ValidateRequest(requestHeader);

            // check if server is running.
            if (!IsRunning)
            {
                throw new StatusException(StatusCodes.BadServerHalted);
            }

            // create context.
            RequestContext context = SessionManager.CreateRequestContext(requestHeader, requestType, channelContext);
            // The incoming request is attached to the context so later handlers can reach it
            // through the context alone.
            context.Incoming = incoming;
            return context;
        }

        /// <summary>
        /// When overridden in a derived class, translates an exception.
        /// </summary>
        /// <param name="diagnosticsMasks">The diagnostics masks.</param>
        /// <param name="preferredLocales">The preferred locales.</param>
        /// <param name="e">The exception to translate.</param>
        /// <returns></returns>
        protected virtual StatusCode TranslateException(
            DiagnosticsMasks diagnosticsMasks,
            IList<string> preferredLocales,
            Exception e)
        {
            // Maps an exception to a status code: null gives Bad, a non-StatusException gives
            // BadUnexpectedError carrying its message, and a StatusException is translated when a
            // translation manager exists.
            if (e == null)
            {
                return StatusCodes.Bad;
            }

            // The pattern variable se is used by every branch that follows.
            if (!(e is StatusException se))
            {
                return new StatusCode(
                    e,
                    StatusCodes.BadUnexpectedError,
                    e.Message);
            }

            // get the translation manager.
            ITranslationManager translationManager = TranslationManager;

            // Without a translation manager, the exception's own status code is returned
            // untranslated.
            if (translationManager == null)
            {
                return se.StatusCode;
            }

            // translate localized text.
            if (LocalizedText.IsNullOrEmpty(se.LocalizedText) && String.IsNullOrEmpty(se.SymbolicId))
            {
                return translationManager.Translate(preferredLocales, se.StatusCode);
            }

            // create an untranslated copy.
            StatusCode innerStatus = StatusCodes.Good;

            // The inner status is kept when either inner-status or inner-diagnostics service bits
            // are requested. For example, masks holding only ServiceLocalizedText leave
            // innerStatus as Good but keep the localized text below.
            if ((diagnosticsMasks & (DiagnosticsMasks.ServiceInnerStatusCode | DiagnosticsMasks.ServiceInnerDiagnostics)) != 0)
            {
                innerStatus = se.InnerStatus;
            }

            LocalizedText localizedText = null;

            if ((diagnosticsMasks & DiagnosticsMasks.ServiceLocalizedText) != 0)
            {
                localizedText = se.LocalizedText;
            }

            // The copy keeps code, symbolic id, namespace and additional info unconditionally;
            // text and inner status depend on the masks checked above.
            StatusCode untranslatedCode = new StatusCode(se.StatusCode.Code, se.SymbolicId, se.NamespaceUri, localizedText, se.AdditionalInfo, innerStatus);

            // return translated code.
            return translationManager.Translate(preferredLocales, untranslatedCode);
        }

        /// <summary>
        /// Creates the diagnostics info.
        /// </summary>
        /// <param name="context">The context.</param>
        /// <param name="error">The error.</param>
        /// <returns></returns>
        private DiagnosticInfo CreateDiagnostics(
            RequestContext context,
            StatusCode error)
        {
            // Returns null unless any operation-level diagnostics bit is set; a status that
            // already carries Diagnostics is used as is, and any other status is translated to the
            // preferred locales first.
            if ((context.DiagnosticsMasks & DiagnosticsMasks.OperationAll) != 0)
            {
                // localize the status code.
                if (error.Diagnostics == null)
                {
                    error = TranslationManager.Translate(context.PreferredLocales, error);
                }

                return new DiagnosticInfo(error, context.DiagnosticsMasks, false, context.DiagnosticsStrings);
            }

            return null;
        }

        /// <summary>
        /// Creates the diagnostics info.
        /// </summary>
        /// <param name="context">The context.</param>
        /// <param name="errors">The errors.</param>
        /// <returns></returns>
        private DiagnosticInfoCollection CreateDiagnostics(RequestContext context, IEnumerable<StatusCode> errors)
        {
            // No operation diagnostics requested means no collection at all, so the per-error loop
            // is skipped.
            if ((context.DiagnosticsMasks & DiagnosticsMasks.OperationAll) == 0)
            {
                return null;
            }

            DiagnosticInfoCollection diagnosticsInfo = new DiagnosticInfoCollection();

            bool hasDiagnostics = false;

            // One entry is added per error, with null for errors lacking diagnostics, so positions
            // line up with the input. For example, three errors where only the second has
            // diagnostics give [null, info, null].
            foreach (StatusCode error in errors)
            {
                DiagnosticInfo diagnostics = null;

                if (error.Diagnostics != null)
                {
                    diagnostics = CreateDiagnostics(context, error);
                    hasDiagnostics = true;
                }

                diagnosticsInfo.Add(diagnostics);
            }

            // If no error carried diagnostics, the all-null collection is dropped and null is
            // returned.
            if (!hasDiagnostics)
            {
                return null;
            }

            return diagnosticsInfo;
        }

        /// <summary>
        /// Tries to load the default string table.
        /// </summary>
        private void LoadDefaultStrings()
        {
            // load the embedded strings.
            Stream istrm = null;

            // Searches the assembly that defines NodeId for the first resource whose name ends in
            // .StatusCodes.csv, ignoring case; with no match, the method returns and adds nothing.
            foreach (String name in typeof(NodeId).Assembly.GetManifestResourceNames())
            {
                if (name.EndsWith(".StatusCodes.csv", StringComparison.OrdinalIgnoreCase))
                {
                    istrm = typeof(NodeId).Assembly.GetManifestResourceStream(name);
                    break;
                }
            }

            if (istrm == null)
            {
                return;
            }

            // read strings from file.
            using StreamReader reader = new StreamReader(istrm);
            // Each line is read as comma-separated fields: the first is ignored, the second is a
            // hex code and the rest is the message; blank lines and lines with fewer than three
            // fields are skipped.
            String line = reader.ReadLine();

            while (line != null)
            {
                if (String.IsNullOrEmpty(line))
                {
                    line = reader.ReadLine();
                    continue;
                }

                String[] fields = line.Split(',');

                // check for required fields.
                if (fields.Length < 3)
                {
                    line = reader.ReadLine();
                    continue;
                }

                // parse error code
                uint code = 0;

                try
                {
                    // The first two characters of the trimmed code field are dropped as a prefix
                    // and the rest is parsed as base 16. For example, "0x1A" becomes "1A" and then
                    // 26; a value that is too short, not hex, or too large throws and the line is
                    // skipped.
                    code = Convert.ToUInt32(fields[1].Trim().Substring(2), 16);
                }
                catch (Exception)
                {
                    line = reader.ReadLine();
                    continue;
                }

                // parse message.
                StringBuilder message = new StringBuilder();

                // Fields from the third onward are joined again with commas, so a message may
                // contain commas. For example, "A,0x1A,Text, more" yields the message "Text,
                // more".
                for (int ii = 2; ii < fields.Length; ii++)
                {
                    if (ii > 2)
                    {
                        message.Append(',');
                    }

                    message.Append(fields[ii]);
                }

                // add translation as the default for the default locale.
                ResourceManager.Add(code, "en-US", message.ToString());
                line = reader.ReadLine();
            }
        }

        /// <summary>
        /// Called when an asynchronous request completes.
        /// </summary>
        /// <param name="context">The context.</param>
        /// <param name="incoming">The incoming.</param>
        protected virtual void OnAsyncRequestComplete(RequestContext context, IEndpointIncomingRequest incoming, bool doNotBlockThread)
        {
            // set response header.
            if (Utils.IncludeInterfaceCall)
            {
                Utils.InterfaceCall("COMPLETE[{1}] {0}", context.RequestType, context.ClientHandle);
            }

            // A new header replaces the one the handler set and keeps only its ServiceResult, so
            // incoming.Response and its ResponseHeader must be non-null here; the timestamp, the
            // client's request handle and the string table come from this call and the context.
            ResponseHeader header = new ResponseHeader();

            header.Timestamp = DateTime.UtcNow;
            header.RequestHandle = context.ClientHandle;
            header.ServiceResult = incoming.Response.ResponseHeader.ServiceResult;
            header.StringTable = new StringCollection(context.DiagnosticsStrings);

            incoming.Response.ResponseHeader = header;

            // send response.
            if (doNotBlockThread)
            {
                ScheduleIncomingRequest(incoming);
            }
            else
            {
                incoming.OperationCompleted(incoming.Response, StatusCodes.Good);
            }

            // update statistics.
            if (context.Session != null)
            {
                context.Session.RequestComplete(context);
            }
        }

        /// <summary>
        /// Called when an asynchronous request completes.
        /// </summary>
        /// <param name="incoming">The incoming request.</param>
        protected virtual void OnAsyncRequestComplete(IEndpointIncomingRequest incoming, bool doNotBlockThread)
        {
            // send response.
            switch (incoming.Request.TypeId.Identifier)
            {
                case DataTypes.FindServersRequest:
                {
                    if (Utils.IncludeInterfaceCall)
                    {
                        Utils.InterfaceCall("COMPLETE[] {0}", ServiceType.FindServers);
                    }

                    break;
                }

                case DataTypes.GetEndpointsRequest:
                {
                    if (Utils.IncludeInterfaceCall)
                    {
                        Utils.InterfaceCall("COMPLETE[] {0}", ServiceType.GetEndpoints);
                    }

                    break;
                }
            }

            // Same dispatch rule as the context overload: scheduled when doNotBlockThread is set,
            // otherwise completed at once with Good.
            if (doNotBlockThread)
            {
                ScheduleIncomingRequest(incoming);
            }
            else
            {
                incoming.OperationCompleted(incoming.Response, StatusCodes.Good);
            }
        }

        /// <summary>
        /// Called when an asynchronous request encounters an error.
        /// </summary>
        /// <param name="context">The context.</param>
        /// <param name="incoming">The incoming.</param>
        /// <param name="e">The error.</param>
        protected virtual void OnAsyncRequestError(RequestContext context, IEndpointIncomingRequest incoming, bool doNotBlockThread, Exception e)
        {
            // set response header.

            if (Utils.IncludeInterfaceCall)
            {
                Utils.InterfaceCall("ERROR[{1}] {0} [{2}] {3}", context.RequestType, context.ClientHandle, e.GetType().Name, e.Message);
            }

            // The exception is translated with the request's diagnostics masks and locales before
            // it is counted and put into the header.
            StatusCode error = TranslateException(
                context.DiagnosticsMasks,
                context.PreferredLocales,
                e);

            // update statistics.
            lock (m_diagnostics)
            {
                // Every failed request adds to the rejected count, and security errors add to a
                // second counter as well; the lock keeps the two counters consistent with other
                // threads.
                m_diagnostics.ServerDiagnosticsSummary.RejectedRequestsCount++;

                if (IsSecurityError(e))
                {
                    m_diagnostics.ServerDiagnosticsSummary.SecurityRejectedRequestsCount++;
                }
            }

            ResponseHeader header = new ResponseHeader();

            header.Timestamp = DateTime.UtcNow;
            header.RequestHandle = context.ClientHandle;
            header.ServiceResult = error;
            // The service-level diagnostics and the string table both draw on the context's
            // diagnostics strings.
            header.ServiceDiagnostics = new DiagnosticInfo(error, context.DiagnosticsMasks, true, context.DiagnosticsStrings);
            header.StringTable = new StringCollection(context.DiagnosticsStrings);

            // send fault.
            incoming.Response = new ServiceFault() { ResponseHeader = header };

            // Any partial response is replaced by a ServiceFault; when completed directly, the
            // translated error is passed as the operation status rather than Good.
            if (doNotBlockThread)
            {
                ScheduleIncomingRequest(incoming);
            }
            else
            {
                incoming.OperationCompleted(incoming.Response, error);
            }

            // update statistics.
            if (context.Session != null)
            {
                context.Session.RequestComplete(context);
            }
        }

        /// <summary>
        /// When overridden in a derived class, called when a synchronous request succeeds.
        /// </summary>
        /// <param name="context">The context.</param>
        /// <returns></returns>
        protected virtual ResponseHeader OnRequestComplete(RequestContext context)
        {
            // set response header.

            if (Utils.IncludeInterfaceCall)
            {
                // Synchronous success path: the header is returned for the caller to attach, with
                // ServiceResult fixed to Good.
                Utils.InterfaceCall("COMPLETE[{1}] {0}", context.RequestType, context.ClientHandle);
            }

            ResponseHeader header = new ResponseHeader
            {
                Timestamp = DateTime.UtcNow,
                RequestHandle = context.ClientHandle,
                ServiceResult = StatusCodes.Good,
                StringTable = new StringCollection(context.DiagnosticsStrings)
            };

            // update statistics.
            if (context.Session != null)
            {
                // The session's request statistics are updated before the header is returned.
                context.Session.RequestComplete(context);
            }

            return header;
        }

        /// <summary>
        /// When overridden in a derived class, called when a synchronous request encounters an error.
        /// </summary>
        /// <param name="context">The context.</param>
        /// <param name="e">The error.</param>
        /// <returns></returns>
        protected virtual ResponseHeader OnRequestError(RequestContext context, Exception e)
        {
            // set response header.

            if (Utils.IncludeInterfaceCall)
            {
                Utils.InterfaceCall("ERROR[{1}] {0} [{2}] {3}", context.RequestType, context.ClientHandle, e.GetType().Name, e.Message);
            }

            // Synchronous error path: it translates, counts and builds the header the same way as
            // the asynchronous error handler, but returns the header instead of creating or
            // sending a ServiceFault.
            StatusCode error = TranslateException(
                context.DiagnosticsMasks,
                context.PreferredLocales,
                e);

            // update statistics.
            lock (m_diagnostics)
            {
                m_diagnostics.ServerDiagnosticsSummary.RejectedRequestsCount++;

                if (IsSecurityError(e))
                {
                    m_diagnostics.ServerDiagnosticsSummary.SecurityRejectedRequestsCount++;
                }
            }

            ResponseHeader header = new ResponseHeader();

            header.Timestamp = DateTime.UtcNow;
            header.RequestHandle = context.ClientHandle;
            header.ServiceResult = error;
            header.ServiceDiagnostics = new DiagnosticInfo(error, context.DiagnosticsMasks, true, context.DiagnosticsStrings);
            header.StringTable = new StringCollection(context.DiagnosticsStrings);

            // update statistics.
            if (context.Session != null)
            {
                context.Session.RequestComplete(context);
            }

            // return fault.
            return header;
        }

        /// <summary>
        /// Determines whether the error is caused by a security error.
        /// </summary>
        /// <param name="e">The error.</param>
        /// <returns>
        ///   <c>true</c> if [is security error] [the specified e]; otherwise, <c>false</c>.
        /// </returns>
        private bool IsSecurityError(Exception e)
        {
            // Exceptions that are not StatusException never count as security errors.
            var se = e as StatusException;

            if (se == null)
            {
                return false;
            }

            // The switch tests CodeBits, so any flag bits on the status code do not affect the
            // match; each listed certificate, identity, signature or secure channel code returns
            // true.
            switch (se.StatusCode.CodeBits)
            {
                case StatusCodes.BadCertificateInvalid:
                case StatusCodes.BadSecurityChecksFailed:
                case StatusCodes.BadCertificateTimeInvalid:
                case StatusCodes.BadCertificateIssuerTimeInvalid:
                case StatusCodes.BadCertificateHostNameInvalid:
                case StatusCodes.BadCertificateUriInvalid:
                case StatusCodes.BadCertificateUseNotAllowed:
                case StatusCodes.BadCertificateIssuerUseNotAllowed:
                case StatusCodes.BadCertificateUntrusted:
                case StatusCodes.BadCertificateRevocationUnknown:
                case StatusCodes.BadCertificateIssuerRevocationUnknown:
                case StatusCodes.BadCertificateRevoked:
                case StatusCodes.BadCertificateIssuerRevoked:
                case StatusCodes.BadUserAccessDenied:
                case StatusCodes.BadIdentityTokenInvalid:
                case StatusCodes.BadIdentityTokenRejected:
                case StatusCodes.BadSecureChannelIdInvalid:
                case StatusCodes.BadSecurityModeRejected:
                case StatusCodes.BadSecurityPolicyRejected:
                case StatusCodes.BadUserSignatureInvalid:
                case StatusCodes.BadApplicationSignatureInvalid:
                case StatusCodes.BadNoValidCertificates:
                case StatusCodes.BadSecureChannelTokenUnknown:
                case StatusCodes.BadIdentityChangeNotSupported:
                {
                    return true;
                }
            }

            return false;
        }
        #endregion

        #region Discovery Server Registration

        /// <summary>
        /// Picks the discovery server endpoint to register with, or null when none passes the
        /// filters or the collection is empty.
        /// </summary>
        private EndpointDescription SelectEndpointForRegisterServer(EndpointDescriptionCollection endpoints, Uri discoveryUrl, string transportProfileUri)
        {
            EndpointDescription endpoint = null;

            foreach (EndpointDescription ep in endpoints)
            {
                // accept discovery servers only
                if (ep.Server.ApplicationType != ApplicationType.DiscoveryServer)
                {
                    continue;
                }

                // match transportProfileUri
                if (ep.TransportProfileUri != transportProfileUri)
                {
                    continue;
                }

                // match security policy
                if (Application.ApplicationCertificate == null && ep.SecurityMode != MessageSecurityMode.None)
                {
                    continue;
                }

                // match discoveryUrl scheme
                if (!ep.EndpointUrl.StartsWith(discoveryUrl.Scheme))
                {
                    continue;
                }

                // The highest SecurityLevel wins, and ties go to the higher SecurityMode value;
                // because the comparisons are strict, the first endpoint seen wins a full tie. For
                // example, levels 1 and 3 give the level 3 endpoint.
                if (endpoint == null
                        || endpoint.SecurityLevel < ep.SecurityLevel
                        || (endpoint.SecurityLevel == ep.SecurityLevel && endpoint.SecurityMode < ep.SecurityMode))
                {
                    endpoint = ep;
                }
            }
            return endpoint;
        }

        /// <summary>
        /// Registers the server with the discovery server.
        /// </summary>
        /// <param name="state">The delay [ms] used for re-establishing after an error.</param>
        private void OnRegisterServer(object state)
        {
            // state is the retry delay in milliseconds from a failed run, and null on a first run
            // or after a success, because the success path schedules the timer with null state.
            if (Utils.IncludeInterfaceCall)
            {
                Utils.InterfaceCall("=> ServerManager.OnRegisterServer");
            }

            EndpointDescription discoveryEndpoint = null;
            var discoveryUrl = m_settings.DiscoveryServerUrl;

            try
            {
                // The previous one-shot timer is disposed before any network work; each run
                // creates the next timer itself.
                if (m_registrationTimer != null)
                {
                    m_registrationTimer.Dispose();
                    m_registrationTimer = null;
                }

                // determine transportProfileUri based on URL
                string transportProfileUri = TransportProfiles.ChooseProfile(discoveryUrl);

                // find a discovery server endpoint to connect ot with a secure channel.
                using (var discoveryClient = DiscoveryClient.Create(
                    this.Application,
                    null,
                    discoveryUrl,
                    transportProfileUri,
                    ThreadPool))
                {
                    RequestHeader requestHeader = new RequestHeader();
                    requestHeader.Timestamp = DateTime.UtcNow;
                    requestHeader.ReturnDiagnostics = 0;
                    // A 2000 ms timeout hint with no diagnostics requested; the registration
                    // request below uses the same values.
                    requestHeader.TimeoutHint = 2000;

                    EndpointDescriptionCollection endpoints = null;

                    // Empty locale and profile lists are sent, so filtering is left to
                    // SelectEndpointForRegisterServer.
                    discoveryClient.GetEndpoints(
                        requestHeader,
                        discoveryUrl.ToString(),
                        new StringCollection(),
                        new StringCollection(),
                        out endpoints);

                    // select a secure endpoint with only a URL scheme match
                    // do not care about ApplicationUri or ProductUri
                    discoveryEndpoint = SelectEndpointForRegisterServer(endpoints, discoveryUrl, transportProfileUri);
                    // Returning here schedules no further attempt, because the old timer was
                    // already disposed and the rescheduling code is not reached.
                    if (discoveryEndpoint == null)
                    {
                        TraceBase<TraceStackModuleInfo>.Warning(
                            "Cannot register with LDS because no suitable endpoint is available. Url={0}, UseSecurity={1}", discoveryUrl, Application.ApplicationCertificate != null);
                        return;
                    }
                }

                using (var registrationClient = RegistrationClient.Create(
                    Application,
                    discoveryEndpoint,
                    null,
                    ThreadPool))
                {

                    RequestHeader requestHeader = new RequestHeader()
                    {
                        Timestamp = DateTime.UtcNow,
                        ReturnDiagnostics = 0,
                        TimeoutHint = 2000
                    };

                    ApplicationDescription application = null;

                    // The server description is taken from the first application endpoint; the
                    // loop breaks after one item.
                    foreach (var endpoint in Application.Endpoints)
                    {
                        application = endpoint.Server;
                        break;
                    }

                    // Create RegisteredServer from ApplicationDescription
                    var registeredServer = new RegisteredServer
                    {
                        ServerNames = new LocalizedTextCollection(new LocalizedText[] { application.ApplicationName }),
                        ServerType = application.ApplicationType,
                        ServerUri = application.ApplicationUri,
                        ProductUri = application.ProductUri,
                        GatewayServerUri = application.GatewayServerUri,
                        DiscoveryUrls = application.DiscoveryUrls,
                        IsOnline = true,
                        SemaphoreFilePath = null
                    };

                    // When RegisterServer2 is disabled by settings, plain RegisterServer is used
                    // and none of the fallbacks below apply.
                    if (m_settings.DisableRegisterServer2)
                    {
                        registrationClient.RegisterServer(requestHeader, registeredServer);
                    }
                    else
                    {
                        try
                        {
                            // The mDNS configuration sent with RegisterServer2 carries no server
                            // name and the configured server capabilities.
                            ExtensionObjectCollection discoveryConfiguration = new ExtensionObjectCollection { new ExtensionObject(
                                                                                   new MdnsDiscoveryConfiguration() {
                                                                                       MdnsServerName = null,
                                                                                       ServerCapabilities = m_configuration.ServerCapabilities
                                                                                   })
                            };

                            registrationClient.RegisterServer2(
                                requestHeader,
                                registeredServer,
                                discoveryConfiguration,
                                out _,
                                out _);
                        }
                        catch (StatusException se)
                        {
                            // A discovery server that reports BadServiceUnsupported is retried
                            // with RegisterServer on the same client; any other status error goes
                            // to the outer catch and triggers backoff.
                            if (se.StatusCode.Code != StatusCodes.BadServiceUnsupported)
                            {
                                throw;
                            }

                            registrationClient.RegisterServer(requestHeader, registeredServer);
                        }
                        catch (TimeoutException)
                        {
                            // Throw the current client away and use a new one.
                            using (var fallbackRegistrationClient = RegistrationClient.Create(
                                Application,
                                discoveryEndpoint,
                                null,
                                ThreadPool))
                            {
                                fallbackRegistrationClient.RegisterServer(requestHeader, registeredServer);
                            }
                        }
                        catch (AggregateException ex)
                        {
                            // An AggregateException is handled only when it wraps a
                            // TaskCanceledException, which is treated like a timeout by retrying
                            // with a new client; any other inner exception is rethrown.
                            if (ex.InnerException is not TaskCanceledException)
                            {
                                throw;
                            }

                            using (var fallbackRegistrationClient = RegistrationClient.Create(
                                Application,
                                discoveryEndpoint,
                                null,
                                ThreadPool))
                            {
                                fallbackRegistrationClient.RegisterServer(requestHeader, registeredServer);
                            }
                        }
                    }

                    TraceBase<TraceStackModuleInfo>.Info("Registered with LDS. Re-registering in {1}s. Url={0}", discoveryUrl, m_settings.RegistrationInterval);
                    // After a successful registration the next run is due in RegistrationInterval
                    // seconds with null state, which resets the backoff. For example, an interval
                    // of 30 gives 30000 ms.
                    m_registrationTimer = new Timer(OnRegisterServer, null, m_settings.RegistrationInterval * 1000, Timeout.Infinite);
                }
            }
            catch (Exception e)
            {
                // The backoff starts at 1000 ms and doubles after each consecutive failure, capped
                // at RegistrationInterval times 1000. With an interval of 10 the delays are 1000,
                // 2000, 4000, 8000 and then 10000 on every later failure.
                int? delay = state as int?;

                if (delay == null)
                {
                    delay = 1000;
                }
                else
                {
                    delay *= 2;
                }

                delay = Math.Min(m_settings.RegistrationInterval * 1000, delay.Value);

                // The log shows the delay in whole seconds by integer division, so 1000 ms prints
                // as 1.
                TraceBase<TraceStackModuleInfo>.Warning(e, "Could not register with LDS. Re-registering in {1}s. Url={0}", discoveryUrl, delay.Value / 1000);
                // The delay is passed both as the due time and as the timer state, so the next
                // failed run doubles it.
                m_registrationTimer = new Timer(OnRegisterServer, delay.Value, delay.Value, Timeout.Infinite);
            }
            finally
            {
                if (Utils.IncludeInterfaceCall)
                {
                    Utils.InterfaceCall("<= Server.OnRegisterServer");
                }
            }
        }
        #endregion
    }
}
