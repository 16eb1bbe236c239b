/*
 * Handles the server side of Browse completion, BrowseNext and TranslateBrowsePathsToNodeIds by
 * splitting each request into per-item operations, handing them to node managers and assembling
 * one response. BeginBrowseNext and BeginTranslate validate the request and give each item a
 * result slot in shared async request data. Items that fail early get their final status at once;
 * the rest get a null placeholder and a node manager Begin call with an On...Complete callback.
 * Callbacks and early failures write results and call OperationComplete, and whichever call sees
 * it return true invokes the matching End method. The End methods fill leftover null slots, add
 * diagnostics when needed, attach the response and pass it to OnAsyncRequestComplete.
 */
#region Using Directives
using System;
using System.Collections.Generic;
using System.Linq;

using NormeTra.UaBase;
using NormeTra.UaServer;
using NormeTra.UaServer.Model;
#endregion

namespace NormeTra.UaServer
{
    public partial class ServerManager : SessionServerBase, IServerMethods, IServerConfigurationMethods, ITraceObjectMethods
    {
        /// <summary>
        /// Completes processing a Browse request.
        /// </summary>
        /// <param name="data">The async request data</param>
        private void EndBrowse(BrowseAsyncRequestData data, bool doNotBlockThread)
        {
            // Trace calls sit behind their Include flags, so formatting work such as building the
            // Variant lists below happens only while that kind of tracing is on.
            if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall)
            {
                TraceBase<TraceServerModuleInfo>.InterfaceCall("=> ServerManager.EndBrowse");
            }

            try
            {
                if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall)
                {
                    // Logs the status codes, reference counts and continuation points of all
                    // results as lists, one entry per result in result order.
                    TraceBase<TraceServerModuleInfo>.InterfaceCall("BrowseResults={0}", new Variant(((List<BrowseResult>)data.Results).Select(i => (i.StatusCode)).ToList()));
                    TraceBase<TraceServerModuleInfo>.InterfaceCall("References.Count={0}", new Variant(((List<BrowseResult>)data.Results).Select(i => (((List<ReferenceDescription>)i.References).Count)).ToList()));
                    TraceBase<TraceServerModuleInfo>.InterfaceCall("ContinuationPoints={0}", new Variant(((List<BrowseResult>)data.Results).Select(i => (i.ContinuationPoint)).ToList()));
                }

                // When the client cancelled the request, the method returns without building a
                // response or calling OnAsyncRequestComplete; the finally block still traces the
                // exit.
                if (data.Context.OperationStatus == StatusCodes.BadRequestCancelledByClient) { return; }

                bool anyError = false;
                for (int ii = 0; ii < ((List<BrowseResult>)data.Results).Count; ii++)
                {
                    // A slot still holding null has no result from a node manager or an early
                    // failure, so it is reported as BadUnexpectedError rather than sent as null.
                    if (((List<BrowseResult>)data.Results)[ii] == null)
                    {
                        ((List<BrowseResult>)data.Results)[ii] = new BrowseResult() { StatusCode = StatusCodes.BadUnexpectedError };
                    }

                    // A status that carries its own Diagnostics sets the flag that makes
                    // diagnostics be built for the whole result list.
                    if (((List<BrowseResult>)data.Results)[ii].StatusCode.Diagnostics != null)
                    {
                        anyError = true;
                    }
                }

                if (anyError)
                {
                    // CreateDiagnostics receives the status codes in result order, so the
                    // diagnostics line up with Results by index; when no status carries
                    // diagnostics, data.DiagnosticInfos is left unchanged.
                    data.DiagnosticInfos = CreateDiagnostics(data.Context, ((List<BrowseResult>)data.Results).Select(c => (c.StatusCode)));
                }

                BrowseResponse response = new BrowseResponse()
                {
                    Results = data.Results,
                    DiagnosticInfos = data.DiagnosticInfos
                };

                // The response is attached to the incoming request before OnAsyncRequestComplete
                // runs, and doNotBlockThread is passed on exactly as this method received it.
                data.Incoming.Response = response;
                OnAsyncRequestComplete(data.Context, data.Incoming, doNotBlockThread);
            }
            catch (Exception e)
            {
                // An exception while building or completing the response goes to
                // OnAsyncRequestError with the same context and incoming request instead of
                // leaving this method.
                OnAsyncRequestError(data.Context, data.Incoming, doNotBlockThread, e);
            }
            finally
            {
                if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall)
                {
                    TraceBase<TraceServerModuleInfo>.InterfaceCall("<= ServerManager.EndBrowse");
                }
            }
        }

        #region OnBrowseNextComplete

        /// <summary>
        /// Begins processing a BrowseNext request.
        /// </summary>
        private void BeginBrowseNext(RequestContext context)
        {
            if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall)
            {
                TraceBase<TraceServerModuleInfo>.InterfaceCall("=> ServerManager.BeginBrowseNext");
            }

            try
            {
                IEndpointIncomingRequest request = context.Incoming;
                BrowseNextRequest requestTyped = (BrowseNextRequest)request.Request;

                // The StatusException is thrown before any async data exists, and since this
                // method has only a finally block, it propagates to the caller.
                if (requestTyped.ContinuationPoints == null || (requestTyped.ContinuationPoints).Count == 0)                {
                    // No continuation points supplied, return BadNothingToDo
                    throw new StatusException(StatusCodes.BadNothingToDo);
                }

                if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall)
                {
                    TraceBase<TraceServerModuleInfo>.InterfaceCall("ContinuationPoints.Count={0}", (requestTyped.ContinuationPoints).Count);
                    TraceBase<TraceServerModuleInfo>.InterfaceCall("ContinuationPoints={0}", new Variant(requestTyped.ContinuationPoints));
                    TraceBase<TraceServerModuleInfo>.InterfaceCall("ReleaseContinuationPoints={0}", requestTyped.ReleaseContinuationPoints);
                }

                // Create results array
                var results = new BrowseResultCollection((requestTyped.ContinuationPoints).Count);

                // Create a second array holding only continuation points in order to request split operation by node manager
                var cps = new List<ContinuationPoint>((requestTyped.ContinuationPoints).Count);
                // Create handles for all operations for the nodemanagers
                var handles = new List<BrowseOperationHandle>((requestTyped.ContinuationPoints).Count);

                // Create async request data
                var data = new BrowseNextAsyncRequestData()
                {
                    Context = context,
                    Incoming = request,
                    Request = requestTyped,
                    ContinuationPoints = new List<ContinuationPoint>(),
                    Results = results,
                    OperationCount = (requestTyped.ContinuationPoints).Count
                };

                // Loop over all requested (sent) continuation points
                bool anyError = false;

                // Pass one appends exactly one result slot per requested point, so a result's
                // index equals the point's position in the request. Invalid points get a final
                // status; valid ones get a null placeholder and a handle. Example: for three
                // points where the second cannot be restored, results are [null,
                // BadContinuationPointInvalid, null] and the handles are (Index 0,
                // ContinuationPointIndex 0) and (Index 2, ContinuationPointIndex 1).
                for (int ii = 0; ii < (requestTyped.ContinuationPoints).Count; ii++)
                {
                    // Restore continuation point
                    ContinuationPoint cp = context.Session.RestoreContinuationPoint((requestTyped.ContinuationPoints)[ii]);
                    // A null from RestoreContinuationPoint is treated as an invalid point, which
                    // finishes that operation immediately.
                    if (cp == null)
                    {
                        // set bad results, the continuation point was not valid
                        lock (data)
                        {
                            ((List<BrowseResult>)results).Add(new BrowseResult { StatusCode = StatusCodes.BadContinuationPointInvalid });
                            // OperationComplete is the left operand of the ||, so it runs on every
                            // call; with the operands swapped, completions after the first true
                            // would go uncounted. Despite its name, the flag records whether
                            // OperationComplete returned true, which decides whether EndBrowseNext
                            // is called from this method.
                            anyError = data.OperationComplete() || anyError;
                        }
                    }
                    else
                    {
                        // Continuation point can be processed, fill structures for later calls to node managers
                        // Note continuation point count and index used in cp structures may differ!
                        cps.Add(cp);
                        // The handle is built from the node and view the restored point carries,
                        // so the node manager continues the browse where it stopped.
                        handles.Add(new BrowseOperationHandle(cp.NodeToBrowse, cp.ViewToBrowse)
                        {
                            Index = ii,
                            ContinuationPointIndex = cps.Count - 1
                        });
                        ((List<BrowseResult>)results).Add(null); // Set invalid browse result to be replaced later on in error case
                        // data.ContinuationPoints grows in step with cps, so
                        // ContinuationPointIndex also selects the point whose settings
                        // OnBrowseNextComplete uses for the result mask.
                        data.ContinuationPoints.Add(cp);
                    }
                }

                // Skipped when no point could be restored, because then pass one has already
                // counted every operation.
                if (cps.Count > 0)
                {
                    // Loop over all relevant continuation points (which belong to a browse operation)
                    for (int ii = 0; ii < handles.Count; ii++)
                    {
                        BrowseOperationHandle handle = handles[ii];
                        // cps and handles were appended together, so the same ii picks a handle
                        // and its own continuation point.
                        ContinuationPoint cp = cps[ii];

                        // The point's own node manager continues the browse, receiving
                        // ReleaseContinuationPoints unchanged; its results arrive through
                        // OnBrowseNextComplete, which gets data as user data and locks it as well.
                        StatusCode status = cp.NodeManager.BeginBrowse(
                            context,
                            handle,
                            cp,
                            requestTyped.ReleaseContinuationPoints,
                            OnBrowseNextComplete,
                            data);

                        // A bad status from BeginBrowse becomes that operation's final result at
                        // its request position and is counted as complete here.
                        if (StatusCode.IsBad(status))
                        {
                            lock (data)
                            {
                                ((List<BrowseResult>)results)[handle.Index] = new BrowseResult { StatusCode = status };
                                anyError = data.OperationComplete() || anyError;
                            }
                        }
                    }
                }

                // All operations done for this request (already)
                if (anyError)
                {
                    // Runs only when the last OperationComplete happened in this method; otherwise
                    // the callback that completes the last operation calls EndBrowseNext.
                    EndBrowseNext(data, false);
                }
            }
            finally
            {
                if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall)
                {
                    TraceBase<TraceServerModuleInfo>.InterfaceCall("<= ServerManager.BeginBrowseNext");
                }
            }
        }

        /// <summary>
        /// Called when a browse operation completes.
        /// </summary>
        private void OnBrowseNextComplete(
            BrowseOperationHandle handle,
            object userData,
            BrowseResult browseResult,
            ContinuationPoint continuationPoint,
            bool doNotBlockThread)
        {
            if (TraceBase<TraceServerModuleInfo>.IncludeProgramFlow)
            {
                TraceBase<TraceServerModuleInfo>.ProgramFlow("=> ServerManager.OnBrowseNextComplete");
            }

            try
            {
                BrowseNextAsyncRequestData data = userData as BrowseNextAsyncRequestData;
                bool anyError = false;

                // The lock serializes this callback with other completions and with
                // BeginBrowseNext's own updates, covering the results, the per-request
                // continuation point count and the completion count.
                lock (data)
                {
                    ((List<BrowseResult>)data.Results)[handle.Index] = browseResult;

                    // apply the result mask to the returned references
                    for (int ii = 0; ii < (browseResult.References).Count; ii++)
                    {
                        // The mask comes from the settings of this operation's restored point,
                        // found by ContinuationPointIndex rather than Index, because invalid
                        // points leave no entry in data.ContinuationPoints.
                        data.ContinuationPoints[handle.ContinuationPointIndex].Settings.ApplyResultMask((browseResult.References)[ii]);
                    }

                    // A new point is kept only while this request's count stays below
                    // MaxBrowseContinuationPoints. Example with a limit of 2 and three operations
                    // each returning a point: the first two callbacks to arrive save theirs, and
                    // the third result is replaced by BadNoContinuationPoints.
                    if (continuationPoint != null)
                    {
                        // save a new continuation point
                        if (data.ContinuationPointCount < m_sessionLimits.MaxBrowseContinuationPoints)
                        {
                            data.ContinuationPointCount++;
                            data.Context.Session.SaveContinuationPoint(continuationPoint);
                        }
                        else
                        {
                            // mark the continuation point as over utilized.
                            ((List<BrowseResult>)data.Results)[handle.Index] = new BrowseResult() { StatusCode = StatusCodes.BadNoContinuationPoints };
                            continuationPoint.Dispose();
                        }
                    }

                    // The operation is counted only after its result is final, including a
                    // possible BadNoContinuationPoints replacement.
                    anyError = data.OperationComplete() || anyError;
                }

                if (anyError)
                {
                    // EndBrowseNext runs outside the lock and receives the doNotBlockThread value
                    // the node manager passed to this callback.
                    EndBrowseNext(data, doNotBlockThread);
                }
            }
            catch (Exception e)
            {
                // Exceptions are traced and not rethrown, so none of them returns to the node
                // manager that invoked the callback.
                TraceBase<TraceServerModuleInfo>.Error(e, "Unexpected error processing OnBrowseNextComplete.");
            }
            finally
            {
                if (TraceBase<TraceServerModuleInfo>.IncludeProgramFlow)
                {
                    TraceBase<TraceServerModuleInfo>.ProgramFlow("<= ServerManager.OnBrowseNextComplete");
                }
            }
        }

        #endregion

        /// <summary>
        /// Completes processing a BrowseNext request.
        /// </summary>
        /// <param name="data">The async request data</param>
        private void EndBrowseNext(BrowseNextAsyncRequestData data, bool doNotBlockThread)
        {
            if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall)
            {
                TraceBase<TraceServerModuleInfo>.InterfaceCall("=> ServerManager.EndBrowseNext");
            }

            try
            {
                if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall)
                {
                    TraceBase<TraceServerModuleInfo>.InterfaceCall("BrowseResults={0}", new Variant(((List<BrowseResult>)data.Results).Select(i => (i.StatusCode)).ToList()));
                    TraceBase<TraceServerModuleInfo>.InterfaceCall("References.Count={0}", new Variant(((List<BrowseResult>)data.Results).Select(i => (((List<ReferenceDescription>)i.References).Count)).ToList()));
                    TraceBase<TraceServerModuleInfo>.InterfaceCall("ContinuationPoints={0}", new Variant(((List<BrowseResult>)data.Results).Select(i => (i.ContinuationPoint)).ToList()));
                }

                // As in EndBrowse, a request the client cancelled stops here without a
                // BrowseNextResponse being built or completed.
                if (data.Context.OperationStatus == StatusCodes.BadRequestCancelledByClient) { return; }

                bool anyError = false;
                for (int jj = 0; jj < ((List<BrowseResult>)data.Results).Count; jj++)
                {
                    // Any slot still null is reported as BadUnexpectedError, so the response never
                    // carries a null result.
                    if (((List<BrowseResult>)data.Results)[jj] == null)
                    {
                        ((List<BrowseResult>)data.Results)[jj] = new BrowseResult() { StatusCode = StatusCodes.BadUnexpectedError };
                    }

                    if (((List<BrowseResult>)data.Results)[jj].StatusCode.Diagnostics != null)
                    {
                        anyError = true;
                    }
                }
                
                if (anyError)
                {
                    // Diagnostics are built only when at least one status carries them, in the
                    // same order as Results.
                    data.DiagnosticInfos = CreateDiagnostics(data.Context, ((List<BrowseResult>)data.Results).Select(c => (c.StatusCode)));
                }

                BrowseNextResponse response = new BrowseNextResponse()
                {
                    Results = data.Results,
                    DiagnosticInfos = data.DiagnosticInfos
                };

                data.Incoming.Response = response;
                OnAsyncRequestComplete(data.Context, data.Incoming, doNotBlockThread);
            }
            catch (Exception e)
            {
                OnAsyncRequestError(data.Context, data.Incoming, doNotBlockThread, e);
            }
            finally
            {
                if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall)
                {
                    TraceBase<TraceServerModuleInfo>.InterfaceCall("<= ServerManager.EndBrowseNext");
                }
            }
        }

        #region OnTranslateComplete

        /// <summary>
        /// Begins processing a Translate request.
        /// </summary>
        private void BeginTranslate(RequestContext context)
        {
            if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall)
            {
                TraceBase<TraceServerModuleInfo>.InterfaceCall("=> ServerManager.BeginTranslate");
            }

            try
            {
                IEndpointIncomingRequest request = context.Incoming;
                TranslateBrowsePathsToNodeIdsRequest requestTyped = (TranslateBrowsePathsToNodeIdsRequest)request.Request;

                // Both validation checks throw before any async data exists; with no catch in this
                // method, the StatusException reaches the caller and no path is processed.
                if (requestTyped.BrowsePaths == null || (requestTyped.BrowsePaths).Count == 0)
                {
                    throw new StatusException(StatusCodes.BadNothingToDo);
                }

                // The limit applies to the request as a whole: with a limit of 10, a request of 11
                // paths is rejected entirely rather than processing the first 10.
                if ((requestTyped.BrowsePaths).Count > m_sessionLimits.MaxNodesPerTranslateBrowsePathsToNodeIds)
                {
                    throw new StatusException(StatusCodes.BadTooManyOperations);
                }

                if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall)
                {
                    TraceBase<TraceServerModuleInfo>.InterfaceCall("BrowsePaths.Count={0}", (requestTyped.BrowsePaths).Count);
                    // Distinct keeps the trace short when several paths share a starting node.
                    TraceBase<TraceServerModuleInfo>.InterfaceCall("StartingNodes={0}", new Variant((requestTyped.BrowsePaths).Select(i => (i.StartingNode)).Distinct().ToList()));
                }

                // Create results array
                var results = new BrowsePathResultCollection((requestTyped.BrowsePaths).Count);

                // Create handles for all operations for the nodemanagers
                var handles = new List<BrowseOperationHandle>((requestTyped.BrowsePaths).Count);

                // Create async request data
                var data = new TranslateAsyncRequestData()
                {
                    Context = context,
                    Incoming = request,
                    Request = requestTyped,
                    Results = results,
                    OperationCount = (requestTyped.BrowsePaths).Count
                };

                // Loop over all browse paths in request to find starting node manager
                bool anyError = false;

                // Each iteration appends exactly one result slot, so a result's index equals the
                // path's position. The checks run in order (starting node, empty relative path,
                // null target name), and the first failure decides the status, so a path with both
                // a bad start and no elements reports the starting node status.
                for (int ii = 0; ii < (requestTyped.BrowsePaths).Count; ii++)
                {
                    BrowseHandle startingNodeHandle = null;

                    // Get browse handle for the give node id
                    StatusCode statusStart = RootNodeManager.GetBrowseHandle(context, null, ((List<BrowsePath>)requestTyped.BrowsePaths)[ii].StartingNode, out startingNodeHandle);

                    // No lock is taken here, unlike in the second loop, because no node manager
                    // call has been started yet, so no callback can touch data.
                    if (StatusCode.IsBad(statusStart))
                    {
                        ((List<BrowsePathResult>)results).Add(new BrowsePathResult { StatusCode = statusStart });
                        anyError = data.OperationComplete() || anyError;
                        continue;
                    }

                    BrowsePath browsePath = ((List<BrowsePath>)requestTyped.BrowsePaths)[ii];

                    // BadNothingToDo: Returned when the browse path specified contains no elements
                    if (browsePath.RelativePath == null || (browsePath.RelativePath.Elements).Count <= 0)
                    {
                        ((List<BrowsePathResult>)results).Add(new BrowsePathResult { StatusCode = StatusCodes.BadNothingToDo });
                        anyError = data.OperationComplete() || anyError;
                        continue;
                    }

                    // BadBrowseNameInvalid: Returned when any element of the relative path has a target name that is null or empty
                    bool invalidName = false;
                    // The scan stops at the first null target name, since one such element is
                    // enough to reject the whole path.
                    for (int jj = 0; jj < (browsePath.RelativePath.Elements).Count; jj++)
                    {
                        if (QualifiedName.IsNull((browsePath.RelativePath.Elements)[jj].TargetName))
                        {
                            invalidName = true;
                            break;
                        }
                    }

                    if (invalidName)
                    {
                        ((List<BrowsePathResult>)results).Add(new BrowsePathResult { StatusCode = StatusCodes.BadBrowseNameInvalid });
                        anyError = data.OperationComplete() || anyError;
                        continue;
                    }

                    // Continue processing since at least the starting node of the browse path is valid
                    handles.Add(new BrowseOperationHandle(startingNodeHandle, null) { Index = ii });
                    ((List<BrowsePathResult>)results).Add(null); // Set invalid browse result to be replaced later on in error case
                }

                if (handles.Count > 0)
                {
                    // Passed to every BeginTranslate call as the number of already processed
                    // elements, zero for each path here.
                    const int processedElements = 0;

                    // Loop over all relevant browse paths
                    for (int ii = 0; ii < handles.Count; ii++)
                    {
                        BrowseOperationHandle handle = handles[ii];

                        // The handle's node manager receives the path's RelativePath, looked up by
                        // handle.Index, and reports the outcome through OnTranslateComplete with
                        // data as callback data.
                        StatusCode result = handle.NodeManager.BeginTranslate(
                            context,
                            handle,
                            ((List<BrowsePath>)requestTyped.BrowsePaths)[(int)handle.Index].RelativePath,
                            processedElements,
                            OnTranslateComplete,
                            data);

                        // The lock is needed here because node managers started earlier in this
                        // loop may already be writing results through OnTranslateComplete.
                        if (StatusCode.IsBad(result))
                        {
                            lock (data)
                            {
                                ((List<BrowsePathResult>)results)[(int)handle.Index] = new BrowsePathResult { StatusCode = result };
                                anyError = data.OperationComplete() || anyError;
                            }
                        }
                    }
                }

                // All operations done for this request (already)
                if (anyError)
                {
                    // Runs only when the last OperationComplete happened in this method, just as
                    // in BeginBrowseNext.
                    EndTranslate(data, false);
                }
            }
            finally
            {
                if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall)
                {
                    TraceBase<TraceServerModuleInfo>.InterfaceCall("<= ServerManager.BeginTranslate");
                }
            }
        }

        /// <summary>
        /// Called when a translate operation completes.
        /// </summary>
        private void OnTranslateComplete(
            BrowseOperationHandle operationHandle,
            object callbackData,
            BrowsePathResult browseResult,
            bool doNotBlockThread)
        {
            try
            {
                TranslateAsyncRequestData data = callbackData as TranslateAsyncRequestData;
                bool anyError = false;

                // The lock serializes this callback with other completions and with
                // BeginTranslate's own updates to results and the completion count.
                lock (data)
                {
                    // A good status with no targets becomes BadNoMatch; the node manager's result
                    // object itself is changed before it is stored.
                    if ((browseResult.StatusCode).IsGood() && (browseResult.Targets).Count == 0)
                    {
                        browseResult.StatusCode = StatusCodes.BadNoMatch;
                    }

                    ((List<BrowsePathResult>)data.Results)[(int)operationHandle.Index] = browseResult;

                    // Operands are in this order so OperationComplete runs on every callback.
                    anyError = data.OperationComplete() || anyError;
                }

                if (anyError)
                {
                    // EndTranslate runs outside the lock and receives the callback's
                    // doNotBlockThread value unchanged.
                    EndTranslate(data, doNotBlockThread);
                }
            }
            catch (Exception e)
            {
                // Exceptions are traced and swallowed here, as in OnBrowseNextComplete, so none of
                // them returns to the node manager.
                TraceBase<TraceServerModuleInfo>.Error(e, "Unexpected error processing OnTranslateComplete.");
            }
        }

        #endregion

        /// <summary>
        /// Completes processing a Translate request.
        /// </summary>
        /// <param name="data">The async request data</param>
        private void EndTranslate(TranslateAsyncRequestData data, bool doNotBlockThread)
        {
            if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall)
            {
                TraceBase<TraceServerModuleInfo>.InterfaceCall("=> ServerManager.EndTranslate");
            }

            try
            {
                if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall)
                {
                    // Only the status codes of the path results are traced.
                    TraceBase<TraceServerModuleInfo>.InterfaceCall("TranslateResults={0}", new Variant(((List<BrowsePathResult>)data.Results).Select(i => (i.StatusCode)).ToList()));
                }

                // A request the client cancelled stops here without a
                // TranslateBrowsePathsToNodeIdsResponse being built or completed.
                if (data.Context.OperationStatus == StatusCodes.BadRequestCancelledByClient) { return; }

                bool anyError = false;
                for (int ii = 0; ii < ((List<BrowsePathResult>)data.Results).Count; ii++)
                {
                    // Slots still null are reported as BadUnexpectedError rather than sent as
                    // null.
                    if (((List<BrowsePathResult>)data.Results)[ii] == null)
                    {
                        ((List<BrowsePathResult>)data.Results)[ii] = new BrowsePathResult() { StatusCode = StatusCodes.BadUnexpectedError };
                    }

                    if (((List<BrowsePathResult>)data.Results)[ii].StatusCode.Diagnostics != null)
                    {
                        anyError = true;
                    }
                }

                if (anyError)
                {
                    // Diagnostics are built only when a status carries them, following the order
                    // of Results.
                    data.DiagnosticInfos = CreateDiagnostics(data.Context, ((List<BrowsePathResult>)data.Results).Select(c => (c.StatusCode)));
                }

                TranslateBrowsePathsToNodeIdsResponse response = new TranslateBrowsePathsToNodeIdsResponse()
                {
                    Results = data.Results,
                    DiagnosticInfos = data.DiagnosticInfos
                };

                data.Incoming.Response = response;
                OnAsyncRequestComplete(data.Context, data.Incoming, doNotBlockThread);
            }
            catch (Exception e)
            {
                // An exception while building or completing the response goes to
                // OnAsyncRequestError instead of propagating.
                OnAsyncRequestError(data.Context, data.Incoming, doNotBlockThread, e);
            }
            finally
            {
                if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall)
                {
                    TraceBase<TraceServerModuleInfo>.InterfaceCall("<= ServerManager.EndTranslate");
                }
            }
        }
    }
}
