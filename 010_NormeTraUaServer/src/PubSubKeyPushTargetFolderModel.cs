using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using NormeTra.UaBase;
using NormeTra.UaSchema;
using NormeTra.UaServer;

namespace NormeTra.UaServer
{
    #region PubSubKeyPushTargetFolderModel Class

    /// <summary>
    /// A folder in the UA information model.
    /// </summary>
    [UaTypeDefinition(NodeId = 25346, NamespaceUri = Namespaces.OpcUa)]
    public class PubSubKeyPushTargetFolderModel : FolderModel, IMethodDispatcher
    {
        #region Constructors

        /// <summary>
        /// Initializes the instance with the default values.
        /// </summary>
        public PubSubKeyPushTargetFolderModel()
        :
            this((PubSubKeyPushTargetFolderModel)null)
        {
        }

        /// <summary>
        /// Initializes the instance with the values contained in the template. 
        /// </summary>
        public PubSubKeyPushTargetFolderModel(
            PubSubKeyPushTargetFolderModel template,
            DummyArgument dummy = null)
        :
            base(template, null)
        {
        }
        #endregion

        #region Public Properties

        /// <summary>
        /// Gets the dispatcher for the method if it supports synchronous calls.
        /// </summary>
        public virtual CallMethodEventHandler GetMethodDispatcher(RequestContext context, NodeId objectId, NodeId methodId)
        {
            // The same dispatcher handles all four folder methods; selection happens in
            // DispatchMethod by comparing the method declaration id.
            return DispatchMethod;
        }

        /// <summary>
        /// Gets the dispatcher for the method if it supports asynchronous calls.
        /// </summary>
        public virtual CallAsyncMethodEventHandler GetAsyncMethodDispatcher(RequestContext context, NodeId objectId, NodeId methodId)
        {
            return DispatchMethodAsync;
        }
            
        /// <summary>
        /// Dispatches the method.
        /// </summary>
        public virtual StatusCode DispatchMethod(
            RequestContext context,
            MethodHandle methodHandle,
            IList<Variant> inputArguments,
            List<StatusCode> inputArgumentResults,
            List<Variant> outputArguments)
        {
            // check if the subclass has been assigned a set of methods to call.
            IPubSubKeyPushTargetFolderMethods methodSet = this.PubSubKeyPushTargetFolderMethods;

            // check if this object will handle the methods itself.
            if (methodSet == null)
            {
                // An explicitly assigned handler is preferred over this object implementing the
                // interface itself.
                methodSet = this as IPubSubKeyPushTargetFolderMethods;
            }

            // check if no methods are supported.
            if (methodSet == null)
            {
                // With no handler available, the synchronous path answers BadUserAccessDenied,
                // while the asynchronous path gives BadNotImplemented for the same case.
                return StatusCodes.BadUserAccessDenied;
            }

            // check if the AddPushTarget method is being called.
            if (methodHandle.MethodDeclarationId == MethodIds.PubSubKeyPushTargetFolderType_AddPushTarget)
            {
                    // allocate the output arguments.

                    // call the method.
                    NodeId pushTargetId = null;
                    // Six positional arguments are read without a count check. Null string
                    // arguments stay null, and a null token policy is replaced by a new empty
                    // UserTokenPolicy instead of null.
                    StatusCode __result = methodSet.AddPushTarget(context,
                                this,
                        inputArguments[0].IsNull?null:inputArguments[0].ToString(),
                        inputArguments[1].IsNull?null:inputArguments[1].ToString(),
                        inputArguments[2].IsNull?null:inputArguments[2].ToString(),
                        inputArguments[3].GetValue<UserTokenPolicy>(new UserTokenPolicy()),
                        inputArguments[4].ToUInt16(),
                        inputArguments[5].ToDouble(),
                        out pushTargetId);

                // The new id is written into slot 0 only on success, so the caller must have sized
                // outputArguments beforehand.
                if (__result.IsGood())
                {
                    outputArguments[0] = new Variant(pushTargetId);
                }

                return __result;
            }

            // check if the AddPushTargetFolder method is being called.
            if (methodHandle.MethodDeclarationId == MethodIds.PubSubKeyPushTargetFolderType_AddPushTargetFolder)
            {
                    // allocate the output arguments.

                    // call the method.
                    NodeId pushTargetFolderNodeId = null;
                    StatusCode __result = methodSet.AddPushTargetFolder(context,
                                this,
                        inputArguments[0].IsNull?null:inputArguments[0].ToString(),
                        out pushTargetFolderNodeId);

                if (__result.IsGood())
                {
                    outputArguments[0] = new Variant(pushTargetFolderNodeId);
                }

                return __result;
            }

            // check if the RemovePushTarget method is being called.
            if (methodHandle.MethodDeclarationId == MethodIds.PubSubKeyPushTargetFolderType_RemovePushTarget)
            {
                // The remove methods have no output arguments, so the handler's status is returned
                // unchanged.
                StatusCode __result =
                    methodSet.RemovePushTarget(context,
                                this,
                        inputArguments[0].ToNodeId());

                return __result;
            }

            // check if the RemovePushTargetFolder method is being called.
            if (methodHandle.MethodDeclarationId == MethodIds.PubSubKeyPushTargetFolderType_RemovePushTargetFolder)
            {
                StatusCode __result =
                    methodSet.RemovePushTargetFolder(context,
                                this,
                        inputArguments[0].ToNodeId());

                return __result;
            }

            // method not supported.
            return StatusCodes.BadMethodInvalid;
        }

        /// <summary>
        /// Gets or sets the object that provides the implementation of the PubSubKeyPushTargetFolderType methods.
        /// </summary>
        public IPubSubKeyPushTargetFolderMethods PubSubKeyPushTargetFolderMethods { get; set; }

        /// <summary>
        /// Gets or sets the object that provides the asynchronous implementation of the PubSubKeyPushTargetFolderType methods.
        /// </summary>
        public IPubSubKeyPushTargetFolderAsyncMethods PubSubKeyPushTargetFolderAsyncMethods { get; set; }

        /// <summary>
        /// Dispatches the method.
        /// </summary>
        public virtual async Task<CallMethodResult> DispatchMethodAsync(
            RequestContext context,
            MethodHandle methodHandle,
            IList<Variant> inputArguments)
        {
            // The async handler is resolved separately from the synchronous one, so a folder may
            // support only one of the two call styles.
            IPubSubKeyPushTargetFolderAsyncMethods methodSet = this.PubSubKeyPushTargetFolderAsyncMethods ?? this as IPubSubKeyPushTargetFolderAsyncMethods;

            StatusCodeCollection inputArgumentResults = new StatusCodeCollection();
            VariantCollection outputArguments = new VariantCollection();
            StatusCode result;

            if (methodSet == null)
            {
                result = StatusCodes.BadNotImplemented;
            }
            else if (methodHandle.MethodDeclarationId == MethodIds.PubSubKeyPushTargetFolderType_AddPushTarget)
            {               
                // The request's cancellation token is forwarded so that the handler can abandon
                // work when the client request is cancelled.
                AddPushTargetAsyncResult callResult = await methodSet.AddPushTargetAsync(context, this,
                        inputArguments[0].IsNull?null:inputArguments[0].ToString(),
                        inputArguments[1].IsNull?null:inputArguments[1].ToString(),
                        inputArguments[2].IsNull?null:inputArguments[2].ToString(),
                        inputArguments[3].GetValue<UserTokenPolicy>(new UserTokenPolicy()),
                        inputArguments[4].ToUInt16(),
                        inputArguments[5].ToDouble(), context.CancellationToken).ConfigureAwait(false);

                result = callResult.StatusCode;

                if (result.IsGood())
                { outputArguments.Add(new Variant(callResult.PushTargetId)); }
            }
            else if (methodHandle.MethodDeclarationId == MethodIds.PubSubKeyPushTargetFolderType_AddPushTargetFolder)
            {               
                AddPushTargetFolderAsyncResult callResult = await methodSet.AddPushTargetFolderAsync(context, this,
                        inputArguments[0].IsNull?null:inputArguments[0].ToString(), context.CancellationToken).ConfigureAwait(false);

                result = callResult.StatusCode;

                if (result.IsGood())
                { outputArguments.Add(new Variant(callResult.PushTargetFolderNodeId)); }
            }
            else if (methodHandle.MethodDeclarationId == MethodIds.PubSubKeyPushTargetFolderType_RemovePushTarget)
            {               
                // The remove handlers return a bare status and add nothing to the output
                // collection.
                result = await methodSet.RemovePushTargetAsync(context, this,
                        inputArguments[0].ToNodeId(), context.CancellationToken).ConfigureAwait(false);
            }
            else if (methodHandle.MethodDeclarationId == MethodIds.PubSubKeyPushTargetFolderType_RemovePushTargetFolder)
            {               
                result = await methodSet.RemovePushTargetFolderAsync(context, this,
                        inputArguments[0].ToNodeId(), context.CancellationToken).ConfigureAwait(false);
            }
            else
            {
                result = StatusCodes.BadMethodInvalid;
            }

            // Output arguments hold a value only for a successful add; every other outcome returns
            // an empty collection, and input results are always empty.
            return new CallMethodResult { StatusCode = result, InputArgumentResults = inputArgumentResults, OutputArguments = outputArguments};
        }
        #endregion

        #region Result Classes

        /// <summary>
        /// The results for the AddPushTarget method.
        /// </summary>
        public struct AddPushTargetAsyncResult
        {
            public StatusCode StatusCode;
            public NodeId PushTargetId;
        }

        /// <summary>
        /// The results for the AddPushTargetFolder method.
        /// </summary>
        public struct AddPushTargetFolderAsyncResult
        {
            public StatusCode StatusCode;
            public NodeId PushTargetFolderNodeId;
        }
        #endregion
    }
    #endregion
}
