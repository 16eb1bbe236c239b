/*
 * Routes client calls to the PubSubConfigurationType methods CloseAndUpdate and ReserveIds,
 * through either a synchronous or an asynchronous path. Both paths unpack the input Variants into
 * typed arguments and hand them to an implementation object. On a Good status they pack the
 * results back into output Variants in a fixed order. Method ids that neither path recognises fall
 * through to the base FileModel dispatcher. The synchronous path prefers FileMethods over this
 * instance; the asynchronous path prefers FileAsyncMethods.
 */
#region Using Directives

using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using NormeTra.UaBase;

#endregion

namespace NormeTra.UaServer
{
    #region PubSubConfigurationModel Class

    public partial class PubSubConfigurationModel
    {
        #region Public Members

        /// <summary>
        /// Constructs a new instance.
        /// </summary>
        public PubSubConfigurationModel()
            : this(null, null)
        {
        }

        /// <summary>
        /// Initializes a new instance of the PubSubConfigurationModel class.
        /// </summary>
        /// <param name="template">The template.</param>
        /// <param name="dummy">The dummy.</param>
        public PubSubConfigurationModel(PubSubConfigurationModel template, DummyArgument dummy = null)
            : base(template)
        {
        }

        /// <summary>
        /// Returns a method dispatcher for the method type (if any) that manages the specified object.
        /// </summary>
        public override CallMethodEventHandler GetMethodDispatcher(RequestContext context, NodeId objectId, NodeId methodId)
        {
            // The object and method ids are ignored, so every method call on this object goes to
            // DispatchMethod. DispatchMethod handles the two PubSub methods itself and passes any
            // other id to the base class.
            return DispatchMethod;
        }

        /// <summary>
        /// Returns a method dispatcher for the method type (if any) that manages the specified object.
        /// </summary>
        public override CallAsyncMethodEventHandler GetAsyncMethodDispatcher(RequestContext context, NodeId objectId, NodeId methodId)
        {
            // As with the synchronous dispatcher, the ids are ignored, so every asynchronous call
            // is routed through DispatchMethodAsync.
            return DispatchMethodAsync;
        }

        /// <summary>
        /// Called when any method belonging to the type is called.
        /// </summary>
        public override StatusCode DispatchMethod(
            RequestContext context,
            MethodHandle methodHandle,
            IList<Variant> inputArguments,
            List<StatusCode> inputArgumentResults,
            List<Variant> outputArguments)
        {
            #region DataAccess : PubSubConfigurationType

            // get the typed version of the default implementation.
            IPubSubConfigurationMethods m = FileMethods as IPubSubConfigurationMethods;

            // check for custom override.
            if (m == null)
            {
                // This class implements IPubSubConfigurationMethods itself, so a FileMethods
                // object that lacks the interface falls back to the class's own CloseAndUpdate and
                // ReserveIds.
                m = this;
            }

            // CloseAndUpdate
            if (methodHandle.MethodDeclarationId == MethodIds.PubSubConfigurationType_CloseAndUpdate)
            {
                // These locals receive the out parameters and are only copied to outputArguments
                // when the call succeeds.
                bool ChangesApplied;
                StatusCode[] ReferencesResults;
                NormeTra.UaBase.PubSubConfigurationValueDataType[] ConfigurationValues;
                NodeId[] ConfigurationObjects;

                // Inputs are positional: 0 is the file handle as UInt32, 1 is
                // RequireCompleteUpdate, and 2 is the reference array, which becomes null if the
                // Variant does not hold that type.
                var result = m.CloseAndUpdate(
                    context,
                    this,
                    inputArguments[0].ToUInt32(),
                    inputArguments[1].ToBoolean(),
                    inputArguments[2].GetValue<NormeTra.UaBase.PubSubConfigurationRefDataType[]>(null),
                    out ChangesApplied,
                    out ReferencesResults,
                    out ConfigurationValues,
                    out ConfigurationObjects);

                // On a bad status no output is written, so the caller's output slots stay as they
                // were supplied.
                if (result.IsGood())
                {
                    // Outputs are assigned by index rather than added, so the caller must pass a
                    // list that already holds at least four entries. Otherwise List indexing
                    // throws.
                    outputArguments[0] = new Variant(ChangesApplied);
                    outputArguments[1] = new Variant(ReferencesResults);
                    outputArguments[2] = new Variant(ConfigurationValues);
                    outputArguments[3] = new Variant(ConfigurationObjects);
                }

                // Returning here stops a handled method from also reaching the base dispatcher.
                return result;
            }

            // ReserveIds
            if (methodHandle.MethodDeclarationId == MethodIds.PubSubConfigurationType_ReserveIds)
            {
                Variant DefaultPublisherId;
                ushort[] WriterGroupIds;
                ushort[] DataSetWriterIds;

                // A null Variant for the transport profile URI becomes a null string instead of
                // the result of ToString. For example, inputs (null, 2, 3) call ReserveIds(null,
                // 2, 3).
                var result = m.ReserveIds(
                    context,
                    this,
                    (inputArguments[0].IsNull) ? (System.String)null : inputArguments[0].ToString(),
                    inputArguments[1].ToUInt16(),
                    inputArguments[2].ToUInt16(),
                    out DefaultPublisherId,
                    out WriterGroupIds,
                    out DataSetWriterIds);

                if (result.IsGood())
                {
                    // DefaultPublisherId is already a Variant, so it is stored as is rather than
                    // wrapped like the two arrays.
                    outputArguments[0] = DefaultPublisherId;
                    outputArguments[1] = new Variant(WriterGroupIds);
                    outputArguments[2] = new Variant(DataSetWriterIds);
                }

                return result;
            }
            #endregion

            // Any method id not matched above, such as the inherited file methods, is handled by
            // FileModel.
            return base.DispatchMethod(context, methodHandle, inputArguments, inputArgumentResults, outputArguments);
        }

        /// <summary>
        /// Called when any method belonging to the type is called.
        /// </summary>
        public override async Task<CallMethodResult> DispatchMethodAsync(RequestContext context, MethodHandle methodHandle, IList<Variant> inputArguments)
        {
            // get the typed version of the default implementation if it exists.
            var async = FileAsyncMethods as IPubSubConfigurationAsyncMethods ?? this as IPubSubConfigurationAsyncMethods;

            // The result starts as Good with empty collections. The two PubSub branches overwrite
            // the status and append outputs.
            var result = new CallMethodResult() { StatusCode = StatusCodes.Good, InputArgumentResults = new StatusCodeCollection(), OutputArguments = new VariantCollection() };

            // check for async implmentation.
            if (async == null)
            {
                // Without an asynchronous implementation, every call on this path returns
                // BadNotImplemented before any method id is checked, so the base dispatcher is not
                // reached either.
                result.StatusCode = StatusCodes.BadNotImplemented;
                return result;
            }

            if (methodHandle.MethodDeclarationId == MethodIds.PubSubConfigurationType_CloseAndUpdate)
            {
                // The request's cancellation token is passed through, so the implementation can
                // abandon the update when the request is cancelled.
                var callResult = await async.CloseAndUpdateAsync(
                    context,
                    this,
                    inputArguments[0].ToUInt32(),
                    inputArguments[1].ToBoolean(),
                    inputArguments[2].GetValue<NormeTra.UaBase.PubSubConfigurationRefDataType[]>(null),
                    context.CancellationToken).ConfigureAwait(false);

                result.StatusCode = callResult.StatusCode;

                if (callResult.StatusCode.IsGood())
                {
                    // Outputs are appended in the same order the synchronous path uses by index:
                    // ChangesApplied, ReferencesResults, ConfigurationValues,
                    // ConfigurationObjects.
                    result.OutputArguments.Add(new Variant(callResult.ChangesApplied));
                    result.OutputArguments.Add(new Variant(callResult.ReferencesResults));
                    result.OutputArguments.Add(new Variant(callResult.ConfigurationValues));
                    result.OutputArguments.Add(new Variant(callResult.ConfigurationObjects));
                }
            }
            else if (methodHandle.MethodDeclarationId == MethodIds.PubSubConfigurationType_ReserveIds)
            {
                var callResult = await async.ReserveIdsAsync(
                    context,
                    this,
                    (inputArguments[0].IsNull) ? (System.String)null : inputArguments[0].ToString(),
                    inputArguments[1].ToUInt16(),
                    inputArguments[2].ToUInt16(),
                    context.CancellationToken).ConfigureAwait(false);

                result.StatusCode = callResult.StatusCode;

                if (callResult.StatusCode.IsGood())
                {
                    // The publisher id is added directly because it is already a Variant.
                    result.OutputArguments.Add(callResult.DefaultPublisherId);
                    result.OutputArguments.Add(new Variant(callResult.WriterGroupIds));
                    result.OutputArguments.Add(new Variant(callResult.DataSetWriterIds));
                }
            }
            else
            {
                // Unhandled ids return the base result directly, so the locally built result is
                // discarded.
                return await base.DispatchMethodAsync(context, methodHandle, inputArguments).ConfigureAwait(false);
            }

            return result;
        }

        /// <summary>
        /// The result of a asynchronous call.
        /// </summary>
        public struct CloseAndUpdateAsyncResult
        {
            /// <summary>
            /// The asynchronous counterpart of the out parameters. DispatchMethodAsync reads the
            /// remaining fields only when StatusCode is Good.
            /// </summary>
            public NormeTra.UaBase.StatusCode StatusCode;
            public bool ChangesApplied;
            public NormeTra.UaBase.StatusCode[] ReferencesResults;
            public NormeTra.UaBase.PubSubConfigurationValueDataType[] ConfigurationValues;
            public NormeTra.UaBase.NodeId[] ConfigurationObjects;
        }

        /// <summary>
        /// The result of a asynchronous call.
        /// </summary>
        public struct ReserveIdsAsyncResult
        {
            /// <summary>
            /// DefaultPublisherId is typed as Variant, so the implementation chooses the value type
            /// placed inside it.
            /// </summary>
            public NormeTra.UaBase.StatusCode StatusCode;
            public NormeTra.UaBase.Variant DefaultPublisherId;
            public ushort[] WriterGroupIds;
            public ushort[] DataSetWriterIds;
        }
        #endregion
    }
    #endregion
}
