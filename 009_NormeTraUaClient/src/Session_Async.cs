/*
 * Exposes Session's Begin/End operation pairs for browsing, method calls, history, node
 * management, subscription transfer and queries as Task-returning methods by handing each pair to
 * TaskFactory.FromAsync. FromAsync invokes the Begin delegate right away, so the request is issued
 * when the wrapper is called. It then runs the End delegate once the operation completes: End's
 * return value becomes the task result, and anything End throws faults the task. Shorter overloads
 * forward to fuller ones with null or default values, CallAsync wraps a single request around
 * CallListAsync, and the query wrappers fold End's out parameters into one result object. Every
 * wrapper passes null as the FromAsync state object and keeps no state of its own beyond the
 * Session instance.
 */
using System;
using System.Collections.Generic;

namespace NormeTra.UaClient
{
    ///<summary>
    /// This is a discribution of a UA Session Class.
    ///  This file contains the different Session API Calls.
    ///</summary>
    public partial class Session
    {
        #region View Service Set
        /// <summary>
        /// BrowseList async-wrapper method.
        /// </summary>
        public System.Threading.Tasks.Task<List<List<UaBase.ReferenceDescription>>> BrowseListAsync(
            UaBase.ViewDescription view,
            List<UaBase.BrowseDescription> nodesToBrowse,
            uint maxReferencesPerBrowse,
            RequestSettings settings)
        {
            // FromAsync overloads accept at most three typed arguments, so the four parameters
            // here are captured by the Begin lambda instead. Only the callback c and state o come
            // from FromAsync, and they must be passed on so that FromAsync learns of completion
            // and calls the End lambda. The task result is the nested list returned by
            // EndBrowseList.
            return System.Threading.Tasks.Task.Factory.FromAsync(
                (c,o) => this.BeginBrowseList(view, nodesToBrowse, maxReferencesPerBrowse, settings, c, o),
                (r) => this.EndBrowseList(r),
                null);
        }

        /// <summary>
        /// Frees the continuationpoints in the server. This is needed otherwise part of the connection resources are unavailable until the browse continuation point timeout has elapsed.
        /// </summary>
        public System.Threading.Tasks.Task ReleaseBrowseContinuationPointAsync(byte[] continuationPoint)
        {
            // Forwards to the two-argument overload with null settings, so the request goes out
            // with whatever BeginReleaseBrowseContinuationPoint does for null settings.
            return ReleaseBrowseContinuationPointAsync(continuationPoint, null);
        }

        /// <summary>
        /// Frees the continuationpoints in the server. This is needed otherwise part of the connection resources are unavailable until the browse continuation point timeout has elapsed.
        /// </summary>
        public System.Threading.Tasks.Task ReleaseBrowseContinuationPointAsync(byte[] continuationPoint, RequestSettings settings)
        {
            // The continuation point travels as FromAsync's typed argument p, while settings is
            // captured by the lambda. The returned Task carries no value; it only completes, or
            // faults with whatever the End call throws.
            return System.Threading.Tasks.Task.Factory.FromAsync(
                (p, c,o) => this.BeginReleaseBrowseContinuationPoint(p, settings, c, o),
                (r) => this.EndReleaseBrowseContinuationPoint(r),
                continuationPoint,
                null);
        }

        /// <summary>
        /// TranslateBrowsePathAsync async-wrapper method.
        /// </summary>
        public System.Threading.Tasks.Task<List<UaBase.BrowsePathResult>> TranslateBrowsePathAsync(IList<UaBase.BrowsePath> pathsToTranslate)
        {
            // Forwards the prebuilt BrowsePath list with null settings to the overload that passes
            // both through FromAsync's typed arguments.
            return TranslateBrowsePathAsync(pathsToTranslate, null);
        }

        /// <summary>
        /// TranslateBrowsePathAsync async-wrapper method.
        /// </summary>
        public System.Threading.Tasks.Task<List<UaBase.BrowsePathResult>> TranslateBrowsePathAsync(UaBase.NodeId startingNodeId, IList<string> browsePaths)
        {
            // Passes null for both the namespace table and the settings; how a null table is
            // handled is up to BeginTranslateBrowsePath.
            return TranslateBrowsePathAsync(startingNodeId, browsePaths, null, null);
        }

        /// <summary>
        /// TranslateBrowsePathAsync async-wrapper method.
        /// </summary>
        public System.Threading.Tasks.Task<List<UaBase.BrowsePathResult>> TranslateBrowsePathAsync(UaBase.NodeId startingNodeId, IList<string> browsePaths, UaBase.NamespaceTable namespaceUris, RequestSettings settings)
        {
            // Four parameters exceed FromAsync's three typed arguments, so all of them are
            // captured in the Begin lambda. This overload takes string paths relative to
            // startingNodeId rather than prebuilt BrowsePath objects.
            return System.Threading.Tasks.Task.Factory.FromAsync(
                (c,o) => this.BeginTranslateBrowsePath(startingNodeId, browsePaths, namespaceUris, settings, c, o),
                (r) => this.EndTranslateBrowsePath(r),
                null);
        }

        /// <summary>
        /// TranslateBrowsePathAsync async-wrapper method.
        /// </summary>
        public System.Threading.Tasks.Task<List<UaBase.BrowsePathResult>> TranslateBrowsePathAsync(IList<UaBase.BrowsePath> pathsToTranslate, RequestSettings settings)
        {
            // Here the list and the settings go in as FromAsync arguments p1 and p2. FromAsync
            // hands them back unchanged to the Begin lambda, which selects the
            // BeginTranslateBrowsePath overload taking a BrowsePath list.
            return System.Threading.Tasks.Task.Factory.FromAsync(
                (p1, p2, c,o) => this.BeginTranslateBrowsePath(p1, p2, c, o),
                (r) => this.EndTranslateBrowsePath(r),
                pathsToTranslate,
                settings,
                null);
        }

        #endregion

        #region Method Service Set
        /// <summary>
        /// CallAsync async-wrapper method.
        /// </summary>
        public async System.Threading.Tasks.Task<UaBase.CallMethodResult> CallAsync(UaBase.NodeId objectToCall, UaBase.NodeId methodToCall, List<UaBase.Variant> inputArguments, RequestSettings settings)
        {
            // Wraps the single object/method pair in a one-element request list so the call takes
            // the same list path as CallListAsync; capacity 1 matches the one item added.
            var methodsToCall = new List<UaBase.CallMethodRequest>(1)
            {
                new UaBase.CallMethodRequest()
                {
                    // A null inputArguments becomes an empty VariantCollection, so the request
                    // always carries a collection; for example, a method without inputs can be
                    // called with null.
                    ObjectId = objectToCall,
                    MethodId = methodToCall,
                    InputArguments = inputArguments == null ? new UaBase.VariantCollection() : new UaBase.VariantCollection(inputArguments)
                }
            };

            // The awaited list is indexed at 0 to return the result for the one request built
            // above. ConfigureAwait(false) lets the continuation run without returning to the
            // caller's synchronization context. A fault from CallListAsync is rethrown here by the
            // await.
            return (await CallListAsync(methodsToCall, settings).ConfigureAwait(false))[0];
        }

        /// <summary>
        /// CallListAsync async-wrapper method.
        /// </summary>
        public System.Threading.Tasks.Task<List<UaBase.CallMethodResult>> CallListAsync(IList<UaBase.CallMethodRequest> methodsToCall, RequestSettings settings)
        {
            // Both parameters are passed as FromAsync typed arguments and reach BeginCallList as
            // p1 and p2; the result list comes from EndCallList.
            return System.Threading.Tasks.Task.Factory.FromAsync(
                (p1, p2, c,o) => this.BeginCallList(p1, p2, c, o),
                (r) => this.EndCallList(r),
                methodsToCall,
                settings,
                null);
        }
        #endregion

        #region History Service Set
        /// <summary>
        /// HistoryReadRawAsync async-wrapper method.
        /// </summary>
        public System.Threading.Tasks.Task<List<HistoryDataReadResult>> HistoryReadRawAsync(IList<UaBase.HistoryReadValueId> nodesToRead, UaBase.ReadRawModifiedDetails details)
        {
            // Source asks the server to return the source timestamps, and null settings are passed
            // through, so callers who need other timestamps must use the longer overload.
            return HistoryReadRawAsync(nodesToRead, details, UaBase.TimestampsToReturn.Source, null);
        }

        /// <summary>
        /// HistoryReadRawAsync async-wrapper method.
        /// </summary>
        public System.Threading.Tasks.Task<List<HistoryDataReadResult>> HistoryReadRawAsync(IList<UaBase.HistoryReadValueId> nodesToRead, UaBase.ReadRawModifiedDetails details, UaBase.TimestampsToReturn timestampsToReturn, RequestSettings settings)
        {
            // All four inputs are captured rather than passed as typed arguments, because
            // FromAsync takes at most three. timestampsToReturn selects which timestamps the
            // server includes with each returned value.
            return System.Threading.Tasks.Task.Factory.FromAsync(
                (c,o) => this.BeginHistoryReadRaw(nodesToRead, details, timestampsToReturn, settings, c, o),
                (r) => this.EndHistoryReadRaw(r),
                null);
        }

        /// <summary>
        /// HistoryReadModifiedAsync async-wrapper method.
        /// </summary>
        public System.Threading.Tasks.Task<List<HistoryDataReadResult>> HistoryReadModifiedAsync(IList<UaBase.HistoryReadValueId> nodesToRead, UaBase.ReadRawModifiedDetails details)
        {
            // Defaults to source timestamps and null settings, like the raw read overload.
            return HistoryReadModifiedAsync(nodesToRead, details, UaBase.TimestampsToReturn.Source, null);
        }

        /// <summary>
        /// HistoryReadModifiedAsync async-wrapper method.
        /// </summary>
        public System.Threading.Tasks.Task<List<HistoryDataReadResult>> HistoryReadModifiedAsync(IList<UaBase.HistoryReadValueId> nodesToRead, UaBase.ReadRawModifiedDetails details, UaBase.TimestampsToReturn timestampsToReturn, RequestSettings settings)
        {
            // Takes the same ReadRawModifiedDetails type as the raw read but goes through the
            // modified Begin/End pair, with the same captured-lambda pattern.
            return System.Threading.Tasks.Task.Factory.FromAsync(
                (c,o) => this.BeginHistoryReadModified(nodesToRead, details, timestampsToReturn, settings, c, o),
                (r) => this.EndHistoryReadModified(r),
                null);
        }

        /// <summary>
        /// HistoryReadProcessedAsync async-wrapper method.
        /// </summary>
        public System.Threading.Tasks.Task<List<HistoryDataReadResult>> HistoryReadProcessedAsync(IList<UaBase.HistoryReadValueId> nodesToRead, UaBase.ReadProcessedDetails details)
        {
            // Defaults to source timestamps and null settings.
            return HistoryReadProcessedAsync(nodesToRead, details, UaBase.TimestampsToReturn.Source, null);
        }

        /// <summary>
        /// HistoryReadProcessedAsync async-wrapper method.
        /// </summary>
        public System.Threading.Tasks.Task<List<HistoryDataReadResult>> HistoryReadProcessedAsync(IList<UaBase.HistoryReadValueId> nodesToRead, UaBase.ReadProcessedDetails details, UaBase.TimestampsToReturn timestampsToReturn, RequestSettings settings)
        {
            // Processed reads take ReadProcessedDetails. As with the other history reads, four
            // inputs force capture in the lambda, and EndHistoryReadProcessed supplies the result
            // list.
            return System.Threading.Tasks.Task.Factory.FromAsync(
                (c,o) => this.BeginHistoryReadProcessed(nodesToRead, details, timestampsToReturn, settings, c, o),
                (r) => this.EndHistoryReadProcessed(r),
                null);
        }

        /// <summary>
        /// HistoryReadAtTimeAsync async-wrapper method.
        /// </summary>
        public System.Threading.Tasks.Task<List<HistoryDataReadResult>> HistoryReadAtTimeAsync(IList<UaBase.HistoryReadValueId> nodesToRead, UaBase.ReadAtTimeDetails details)
        {
            // Defaults to source timestamps and null settings.
            return HistoryReadAtTimeAsync(nodesToRead, details, UaBase.TimestampsToReturn.Source, null);
        }

        /// <summary>
        /// HistoryReadAtTimeAsync async-wrapper method.
        /// </summary>
        public System.Threading.Tasks.Task<List<HistoryDataReadResult>> HistoryReadAtTimeAsync(IList<UaBase.HistoryReadValueId> nodesToRead, UaBase.ReadAtTimeDetails details, UaBase.TimestampsToReturn timestampsToReturn, RequestSettings settings)
        {
            // At-time reads pass ReadAtTimeDetails through the same captured-lambda pattern and
            // end through EndHistoryReadAtTime.
            return System.Threading.Tasks.Task.Factory.FromAsync(
                (c,o) => this.BeginHistoryReadAtTime(nodesToRead, details, timestampsToReturn, settings, c, o),
                (r) => this.EndHistoryReadAtTime(r),
                null);
        }

        /// <summary>
        /// Frees the continuationpoints in the server. This is needed otherwise part of the connection resources are unavailable until the browse continuation point timeout has elapsed.
        /// </summary>
        public System.Threading.Tasks.Task ReleaseHistoryContinuationPointsAsync(IList<UaBase.HistoryReadValueId> nodesToRead)
        {
            // Forwards with null details and null settings to the three-argument overload.
            return ReleaseHistoryContinuationPointsAsync(nodesToRead, null, null);
        }

        /// <summary>
        /// Frees the continuationpoints in the server. This is needed otherwise part of the connection resources are unavailable until the browse continuation point timeout has elapsed.
        /// </summary>
        public System.Threading.Tasks.Task ReleaseHistoryContinuationPointsAsync(IList<UaBase.HistoryReadValueId> nodesToRead, UaBase.HistoryReadDetails details, RequestSettings settings)
        {
            // With exactly three inputs, all of them fit FromAsync's typed arguments p1 to p3. The
            // task has no result value and only signals completion or the exception thrown by
            // EndReleaseHistoryContinuationPoints.
            return System.Threading.Tasks.Task.Factory.FromAsync(
                (p1, p2, p3, c,o) => this.BeginReleaseHistoryContinuationPoints(p1, p2, p3, c, o),
                (r) => this.EndReleaseHistoryContinuationPoints(r),
                nodesToRead,
                details,
                settings,
                null);
        }

        /// <summary>
        /// HistoryUpdateDataAsync async-wrapper method.
        /// </summary>
        public System.Threading.Tasks.Task<List<HistoryDataUpdateResult>> HistoryUpdateDataAsync(IList<UaBase.UpdateDataDetails> nodesToUpdate, RequestSettings settings)
        {
            // The update and delete wrappers below share one pattern. The item list and settings
            // go through FromAsync typed arguments p1 and p2, End's list becomes the task result,
            // and the task faults if End throws.
            return System.Threading.Tasks.Task.Factory.FromAsync(
                (p1, p2, c,o) => this.BeginHistoryUpdateData(p1, p2, c, o),
                (r) => this.EndHistoryUpdateData(r),
                nodesToUpdate,
                settings,
                null);
        }

        /// <summary>
        /// HistoryUpdateStructureDataAsync async-wrapper method.
        /// </summary>
        public System.Threading.Tasks.Task<List<HistoryDataUpdateResult>> HistoryUpdateStructureDataAsync(IList<UaBase.UpdateStructureDataDetails> nodesToUpdate, RequestSettings settings)
        {
            // Structure-data updates use the same HistoryDataUpdateResult result type as plain
            // data updates.
            return System.Threading.Tasks.Task.Factory.FromAsync(
                (p1, p2, c,o) => this.BeginHistoryUpdateStructureData(p1, p2, c, o),
                (r) => this.EndHistoryUpdateStructureData(r),
                nodesToUpdate,
                settings,
                null);
        }

        /// <summary>
        /// HistoryDeleteRawAsync async-wrapper method.
        /// </summary>
        public System.Threading.Tasks.Task<List<HistoryDataUpdateResult>> HistoryDeleteRawAsync(IList<UaBase.DeleteRawModifiedDetails> nodesToDelete, RequestSettings settings)
        {
            // Raw deletes also report HistoryDataUpdateResult entries, taken from
            // EndHistoryDeleteRaw.
            return System.Threading.Tasks.Task.Factory.FromAsync(
                (p1, p2, c,o) => this.BeginHistoryDeleteRaw(p1, p2, c, o),
                (r) => this.EndHistoryDeleteRaw(r),
                nodesToDelete,
                settings,
                null);
        }

        /// <summary>
        /// HistoryDeleteAtTimeAsync async-wrapper method.
        /// </summary>
        public System.Threading.Tasks.Task<List<HistoryDataUpdateResult>> HistoryDeleteAtTimeAsync(IList<UaBase.DeleteAtTimeDetails> nodesToDelete, RequestSettings settings)
        {
            // At-time deletes take DeleteAtTimeDetails and end through EndHistoryDeleteAtTime with
            // the same result type.
            return System.Threading.Tasks.Task.Factory.FromAsync(
                (p1, p2, c,o) => this.BeginHistoryDeleteAtTime(p1, p2, c, o),
                (r) => this.EndHistoryDeleteAtTime(r),
                nodesToDelete,
                settings,
                null);
        }

        /// <summary>
        /// HistoryReadEventAsync async-wrapper method.
        /// </summary>
        public System.Threading.Tasks.Task<List<HistoryEventReadResult>> HistoryReadEventAsync(IList<UaBase.HistoryReadValueId> nodesToRead, UaBase.ReadEventDetails details)
        {
            // Forwards with null settings; unlike the data reads, neither event-read overload has
            // a timestamps parameter.
            return HistoryReadEventAsync(nodesToRead, details, null);
        }

        /// <summary>
        /// HistoryReadEventAsync async-wrapper method.
        /// </summary>
        public System.Threading.Tasks.Task<List<HistoryEventReadResult>> HistoryReadEventAsync(IList<UaBase.HistoryReadValueId> nodesToRead, UaBase.ReadEventDetails details, RequestSettings settings)
        {
            // The three inputs map to p1 to p3, and event history comes back as
            // HistoryEventReadResult entries.
            return System.Threading.Tasks.Task.Factory.FromAsync(
                (p1, p2, p3, c,o) => this.BeginHistoryReadEvent(p1, p2, p3, c, o),
                (r) => this.EndHistoryReadEvent(r),
                nodesToRead,
                details,
                settings,
                null);
        }

        /// <summary>
        /// HistoryUpdateEventAsync async-wrapper method.
        /// </summary>
        public System.Threading.Tasks.Task<List<HistoryEventUpdateResult>> HistoryUpdateEventAsync(IList<UaBase.UpdateEventDetails> nodesToUpdate, RequestSettings settings)
        {
            // Event updates report HistoryEventUpdateResult entries, taken from
            // EndHistoryUpdateEvent.
            return System.Threading.Tasks.Task.Factory.FromAsync(
                (p1, p2, c,o) => this.BeginHistoryUpdateEvent(p1, p2, c, o),
                (r) => this.EndHistoryUpdateEvent(r),
                nodesToUpdate,
                settings,
                null);
        }

        /// <summary>
        /// HistoryDeleteEventAsync async-wrapper method.
        /// </summary>
        public System.Threading.Tasks.Task<List<HistoryEventUpdateResult>> HistoryDeleteEventAsync(IList<UaBase.DeleteEventDetails> nodesToUpdate, RequestSettings settings)
        {
            // Event deletes take DeleteEventDetails items and reuse the HistoryEventUpdateResult
            // type for their results.
            return System.Threading.Tasks.Task.Factory.FromAsync(
                (p1, p2, c,o) => this.BeginHistoryDeleteEvent(p1, p2, c, o),
                (r) => this.EndHistoryDeleteEvent(r),
                nodesToUpdate,
                settings,
                null);
        }
        #endregion

        #region NodeManagement Service Set
        /// <summary>
        /// AddNodesAsync async-wrapper method.
        /// </summary>
        public System.Threading.Tasks.Task<List<UaBase.AddNodesResult>> AddNodesAsync(IList<UaBase.AddNodesItem> nodesToAdd, RequestSettings settings)
        {
            // Node-management wrappers pass the item list and settings as typed arguments p1 and
            // p2; here EndAddNodes supplies the AddNodesResult list.
            return System.Threading.Tasks.Task.Factory.FromAsync(
                (p1, p2, c,o) => this.BeginAddNodes(p1, p2, c, o),
                (r) => this.EndAddNodes(r),
                nodesToAdd,
                settings,
                null);
        }

        /// <summary>
        /// AddReferencesAsync async-wrapper method.
        /// </summary>
        public System.Threading.Tasks.Task<List<UaBase.StatusCode>> AddReferencesAsync(IList<UaBase.AddReferencesItem> referencesToAdd, RequestSettings settings)
        {
            // Reference additions yield a plain StatusCode list rather than a richer result type.
            return System.Threading.Tasks.Task.Factory.FromAsync(
                (p1, p2, c,o) => this.BeginAddReferences(p1, p2, c, o),
                (r) => this.EndAddReferences(r),
                referencesToAdd,
                settings,
                null);
        }

        /// <summary>
        /// DeleteNodesAsync async-wrapper method.
        /// </summary>
        public System.Threading.Tasks.Task<List<UaBase.StatusCode>> DeleteNodesAsync(IList<UaBase.DeleteNodesItem> nodesToDelete, RequestSettings settings)
        {
            // Node deletes also end with a StatusCode list, taken from EndDeleteNodes.
            return System.Threading.Tasks.Task.Factory.FromAsync(
                (p1, p2, c,o) => this.BeginDeleteNodes(p1, p2, c, o),
                (r) => this.EndDeleteNodes(r),
                nodesToDelete,
                settings,
                null);
        }

        /// <summary>
        /// DeleteReferencesAsync async-wrapper method.
        /// </summary>
        public System.Threading.Tasks.Task<List<UaBase.StatusCode>> DeleteReferencesAsync(IList<UaBase.DeleteReferencesItem> referencesToDelete, RequestSettings settings)
        {
            // Reference deletes likewise yield a StatusCode list, taken from EndDeleteReferences.
            return System.Threading.Tasks.Task.Factory.FromAsync(
                (p1, p2, c,o) => this.BeginDeleteReferences(p1, p2, c, o),
                (r) => this.EndDeleteReferences(r),
                referencesToDelete,
                settings,
                null);
        }

        /// <summary>
        /// RegisterNodesAsync async-wrapper method.
        /// </summary>
        public System.Threading.Tasks.Task<List<UaBase.NodeId>> RegisterNodesAsync(IList<UaBase.NodeId> nodesToRegister, RequestSettings settings)
        {
            // The NodeId list returned by EndRegisterNodes becomes the task result.
            return System.Threading.Tasks.Task.Factory.FromAsync(
                (p1, p2, c,o) => this.BeginRegisterNodes(p1, p2, c, o),
                (r) => this.EndRegisterNodes(r),
                nodesToRegister,
                settings,
                null);
        }

        /// <summary>
        /// UnregisterNodesAsync async-wrapper method.
        /// </summary>
        public System.Threading.Tasks.Task UnregisterNodesAsync(IList<UaBase.NodeId> nodesToUnregister, RequestSettings settings)
        {
            // The returned Task has no result value; it completes, or faults, when
            // EndUnregisterNodes runs.
            return System.Threading.Tasks.Task.Factory.FromAsync(
                (p1, p2, c,o) => this.BeginUnregisterNodes(p1, p2, c, o),
                (r) => this.EndUnregisterNodes(r),
                nodesToUnregister,
                settings,
                null);
        }
        #endregion

        #region Subscription Service Set
        /// <summary>
        /// TransferFromSessionAsync async-wrapper method.
        /// </summary>
        public System.Threading.Tasks.Task<List<TransferFromSessionResult>> TransferFromSessionAsync(Session sourceSession, bool sendInitialValues, RequestSettings settings)
        {
            // The Begin lambda ignores p1 to p3 and uses the captured parameters instead.
            // FromAsync hands back the same three values it was given, so the call that is made is
            // identical either way.
            return System.Threading.Tasks.Task.Factory.FromAsync(
                (p1, p2, p3, c,o) => this.BeginTransferFromSession(sourceSession, sendInitialValues, settings, c, o),
                (r) => this.EndTransferFromSession(r),
                sourceSession,
                sendInitialValues,
                settings,
                null);
        }

        /// <summary>
        /// InternalTransferSubscriptionsAsync async-wrapper method.
        /// </summary>
        public System.Threading.Tasks.Task<List<UaBase.TransferResult>> InternalTransferSubscriptionsAsync(IList<uint> subscriptionsToTransfer, bool sendInitialValues, RequestSettings settings)
        {
            // Subscriptions are identified here by uint ids, and End returns TransferResult
            // entries. Begin again receives the captured parameters rather than p1 to p3.
            return System.Threading.Tasks.Task.Factory.FromAsync(
                (p1, p2, p3, c,o) => this.BeginInternalTransferSubscriptions(subscriptionsToTransfer, sendInitialValues, settings, c, o),
                (r) => this.EndInternalTransferSubscriptions(r),
                subscriptionsToTransfer,
                sendInitialValues,
                settings,
                null);
        }

        /// <summary>
        /// TransferSubscriptionsAsync async-wrapper method.
        /// </summary>
        public System.Threading.Tasks.Task<List<UaBase.StatusCode>> TransferSubscriptionsAsync(IList<Subscription>subscriptions, RequestSettings settings)
        {
            // Takes Subscription objects rather than ids and yields a StatusCode list; p1 and p2
            // are ignored in favour of the captured values.
            return System.Threading.Tasks.Task.Factory.FromAsync(
                (p1, p2, c,o) => this.BeginTransferSubscriptions(subscriptions, settings, c, o),
                (r) => this.EndTransferSubscriptions(r),
                subscriptions,
                settings,
                null);
        }

        /// <summary>
        /// TransferSingleSubscriptionAsync async-wrapper method.
        /// </summary>
        public System.Threading.Tasks.Task<UaBase.StatusCode> TransferSingleSubscriptionAsync(Subscription subscription, RequestSettings settings)
        {
            // Single-subscription variant whose task result is one StatusCode rather than a list.
            return System.Threading.Tasks.Task.Factory.FromAsync(
                (p1, p2, c,o) => this.BeginTransferSingleSubscription(subscription, settings, c, o),
                (r) => this.EndTransferSingleSubscription(r),
                subscription,
                settings,
                null);
        }

        #endregion
        #region  Query Service Set
        /// <summary>
        /// QueryAsync async-wrapper method.
        /// </summary>
        public System.Threading.Tasks.Task<QueryResult> QueryAsync(QueryContext queryContext, RequestSettings settings)
        {
            // The Begin lambda uses the captured queryContext and settings. The End side is a
            // block lambda because EndQuery returns the data sets plus two out values, and all
            // three must be folded into one QueryResult.
            return System.Threading.Tasks.Task.Factory.FromAsync(
                (p1, p2, c,o) => this.BeginQuery(queryContext, settings, c, o),
                (ar) =>
                {
                    byte[] continuationPoint;
                    QueryValidationResult validationResult;
                    // EndQuery runs when the operation completes; if it throws, no QueryResult is
                    // built and the task faults with that exception.
                    List<UaBase.QueryDataSet> querySets = this.EndQuery(ar, out continuationPoint, out validationResult);
                    // Bundles the continuation point with the data sets, so a caller can pass it
                    // to QueryNextAsync to fetch further results.
                    return new QueryResult
                    {
                        QueryDataSets = querySets,
                        ContinuationPoint = continuationPoint,
                        ValidationResult = validationResult
                    };
                },
                queryContext,
                settings,
                null);
        }

        /// <summary>
        /// QueryNextAsync async-wrapper method.
        /// </summary>
        public System.Threading.Tasks.Task<QueryNextResult> QueryNextAsync(byte[] continuationPoint, bool releaseContinuationPoint, RequestSettings settings)
        {
            // releaseContinuationPoint is passed to BeginQueryNext along with the point. The End
            // lambda collects the next continuation point alongside the data sets.
            return System.Threading.Tasks.Task.Factory.FromAsync(
                (p1, p2, p3, c,o) => this.BeginQueryNext(continuationPoint, releaseContinuationPoint, settings, c, o),
                (ar) =>
                {
                    byte[] nextContinuationPoint;
                    // The continuation point returned here replaces the one passed in, and it is
                    // the one a following QueryNextAsync call would take.
                    List<UaBase.QueryDataSet> querySets = this.EndQueryNext(ar, out nextContinuationPoint);
                    return new QueryNextResult
                    {
                        QueryDataSets = querySets,
                        ContinuationPoint = nextContinuationPoint
                    };
                },
                continuationPoint,
                releaseContinuationPoint,
                settings,
                null);
        }
        #endregion
    }
}
