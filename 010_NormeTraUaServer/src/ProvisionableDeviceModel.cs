/*
 * Exposes an OPC UA object model with one Boolean variable, IsSingleton, and routes calls of two
 * methods, RequestTickets and SetRegistrarEndpoints, to a pluggable handler. The server asks
 * GetMethodDispatcher or GetAsyncMethodDispatcher for a delegate. It then invokes DispatchMethod
 * or DispatchMethodAsync, which choose the operation by the method handle's MethodDeclarationId.
 * Each dispatcher takes the handler from its property first. If that is null, it falls back to
 * this instance cast to the handler interface, so a subclass can implement the methods itself.
 */
#region Using Statements

using System;
using System.Collections.Generic;
using System.Threading;
using System.Threading.Tasks;
using NormeTra.UaBase;
using NormeTra.UaServer;
#endregion

namespace NormeTra.UaServer
{
    #region ProvisionableDeviceModel Class
    /// <remarks />
    [UaTypeDefinition(NodeId = 26871U, NamespaceUri = Namespaces.Opc_Ua)]
    public class ProvisionableDeviceModel : BaseObjectModel, IMethodDispatcher
    {
        #region Private Declarations

        #region Field declarations for the IsSingleton variable
        private bool m_IsSingleton;
        #endregion

        #endregion
        /// <summary>
        /// Chains to the template constructor with nulls, so a default instance copies nothing and
        /// IsSingleton stays false.
        /// </summary>
        public ProvisionableDeviceModel()
        : this(null, null)
        { }

        /// <summary>
        /// The base part is built first from the same template. IsSingleton is then copied through
        /// its setter, so the copy goes through SetField like any other write. The second parameter
        /// is never read.
        /// </summary>
        public ProvisionableDeviceModel(
            ProvisionableDeviceModel template,
            DummyArgument dummy = null)
            : base(template)
        {
            if (template != null)
            {
                IsSingleton = template.IsSingleton;
            }
        }

        #region Instance declarations for the IsSingleton variable
        /// <remarks />
        [UaInstanceDeclaration(NamespaceUri = Namespaces.Opc_Ua)]
        public bool IsSingleton
        {
            get
            {
                return m_IsSingleton;
            }

            set
            {
                // Writes go through the base SetField with the name from nameof, which stays in
                // step if the property is renamed.
                SetField(ref m_IsSingleton, value, nameof(IsSingleton));
            }
        }

        #endregion


        /// <summary>
        /// The context and both node ids are ignored, so every method on this object gets the same
        /// delegate. The operation is chosen later, inside DispatchMethod.
        /// </summary>
        public virtual CallMethodEventHandler GetMethodDispatcher(
            RequestContext context,
            NodeId           objectId,
            NodeId           methodId)
        {
            return DispatchMethod;
        }

        public virtual CallAsyncMethodEventHandler GetAsyncMethodDispatcher(
            RequestContext context,
            NodeId           objectId,
            NodeId           methodId)
        {
            return DispatchMethodAsync;
        }

        public virtual StatusCode DispatchMethod(
            RequestContext                context,
            MethodHandle                  methodHandle,
            IList<Variant>                inputArguments,
            List<StatusCode>              inputArgumentResults,
            List<Variant>                 outputArguments)
        {
            var handler = ProvisionableDeviceMethods;

            if (handler == null)
            {
                handler = this as IProvisionableDeviceMethods;
            }

            // With no handler from either source, the synchronous path answers
            // BadUserAccessDenied. The asynchronous path answers BadNotImplemented in the same
            // case.
            if (handler == null) {
                return StatusCodes.BadUserAccessDenied;
            }

            if (methodHandle.MethodDeclarationId == MethodIds.ProvisionableDeviceType_RequestTickets)
            {
                string[] tickets;
                var _result = handler.RequestTickets(
                    context,
                    this,
                    out tickets);

                if (_result.IsGood())
                {
                    // Assigns by index, so the caller must pass outputArguments with at least one
                    // slot; indexing a List past its Count throws ArgumentOutOfRangeException.
                    outputArguments[0] = new Variant(tickets);
                }

                return _result;
            }

            if (methodHandle.MethodDeclarationId == MethodIds.ProvisionableDeviceType_SetRegistrarEndpoints)
            {
                // Reads the first input argument as an ApplicationDescription array, with the
                // typed default choosing that target type. An empty inputArguments list makes the
                // index throw.
                var _result = handler.SetRegistrarEndpoints(
                    context,
                    this,
                    inputArguments[0].GetValue(default(ApplicationDescription[])));

                _result.IsGood();

                return _result;
            }


            return StatusCodes.BadMethodInvalid;
        }

        #region IProvisionableDeviceMethods Member

        public IProvisionableDeviceMethods ProvisionableDeviceMethods { get; set; }

        #endregion
        #region IProvisionableDeviceAsyncMethods Member

        public IProvisionableDeviceAsyncMethods ProvisionableDeviceAsyncMethods { get; set; }

        public virtual async Task<CallMethodResult> DispatchMethodAsync(
            RequestContext    context,
            MethodHandle      methodHandle,
            IList<Variant>    inputArguments)
        {
            IProvisionableDeviceAsyncMethods handler = ProvisionableDeviceAsyncMethods;

            if (handler == null)
            {
                handler = this as IProvisionableDeviceAsyncMethods;
            }

            // Stays empty on every path; no per-argument results are filled in here.
            var inputArgumentResults = new StatusCodeCollection();

            var outputArguments = new VariantCollection();

            StatusCode statusCode;

            if (handler == null)
            {
                statusCode = StatusCodes.BadNotImplemented;
            }
            else
            if (methodHandle.MethodDeclarationId == MethodIds.ProvisionableDeviceType_RequestTickets)
            {
                // The request's CancellationToken is handed to the handler. ConfigureAwait(false)
                // lets the continuation run without the captured synchronization context.
                RequestTicketsAsyncResult _result = await handler.RequestTicketsAsync(
                    context,
                    this,
                    context.CancellationToken).ConfigureAwait(false);

                statusCode = _result.StatusCode;

                if (statusCode.IsGood())
                {
                    // Uses Add rather than an index because this collection starts empty: a good
                    // status yields exactly one output argument, and any other status yields none.
                    outputArguments.Add(new Variant(_result.Tickets));
                }
            }
            else if (methodHandle.MethodDeclarationId == MethodIds.ProvisionableDeviceType_SetRegistrarEndpoints)
            {
                statusCode = await handler.SetRegistrarEndpointsAsync(
                    context,
                    this,
                    inputArguments[0].GetValue(default(ApplicationDescription[])),
                    context.CancellationToken).ConfigureAwait(false);
            }
            else
            {
                statusCode = StatusCodes.BadMethodInvalid;
            }

            // Every branch ends in one CallMethodResult, so failures still return empty
            // collections rather than null ones.
            return new CallMethodResult()
            {
                StatusCode = statusCode,
                InputArgumentResults = inputArgumentResults,
                OutputArguments = outputArguments,
            };
        }

        /// <summary>
        /// Carries the handler's status together with its string array, since an async method
        /// cannot use out parameters. Fields left unset keep their default values.
        /// </summary>
        public struct RequestTicketsAsyncResult
        {
            public StatusCode StatusCode;
            public string[] Tickets;
        }

        #endregion
    }
    #endregion
}
