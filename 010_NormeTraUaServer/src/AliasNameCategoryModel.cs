using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using NormeTra.UaBase;
using NormeTra.UaSchema;
using NormeTra.UaServer;

namespace NormeTra.UaServer
{
    #region AliasNameCategoryModel Class

    /// <summary>
    /// The base class for all AliasNameCategory instances.
    /// </summary>
    [UaTypeDefinition(NodeId = 23456, NamespaceUri = Namespaces.OpcUa)]
    public class AliasNameCategoryModel : FolderModel, IMethodDispatcher
    {
        /// <summary>
        /// Holds null until a value is assigned or copied from a template, so a null here means the
        /// property was never set rather than zero.
        /// </summary>
        private UInt32? m_lastChange;

        #region Constructors

        /// <summary>
        /// Initializes the instance with the default values.
        /// </summary>
        public AliasNameCategoryModel()
        :
            this((AliasNameCategoryModel)null)
        {
        }

        /// <summary>
        /// Initializes the instance with the values contained in the template. 
        /// </summary>
        public AliasNameCategoryModel(
            AliasNameCategoryModel template,
            DummyArgument dummy = null)
        :
            base(template, null)
        {
            // A null template leaves LastChange null; only a non-null template value is copied,
            // and it goes through the setter so the change is reported via SetField.
            if (template != null)
            {
                if (template.LastChange != null)
                {
                    LastChange = template.LastChange;
                }
            }
        }
        #endregion

        #region Public Properties

        /// <summary>
        /// A lastchange property.
        /// </summary>
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public UInt32? LastChange
        {
            get { return m_lastChange; }
            // SetField receives the property name as a literal string, so renaming the property
            // without updating this string would report the change under the old name.
            set { SetField(ref m_lastChange, value, "LastChange"); }
        }

        /// <summary>
        /// Gets the dispatcher for the method if it supports synchronous calls.
        /// </summary>
        public virtual CallMethodEventHandler GetMethodDispatcher(RequestContext context, NodeId objectId, NodeId methodId)
        {
            // The same dispatcher is returned for every object and method id; the choice of method
            // is made later, from the method handle, inside DispatchMethod.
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
            IAliasNameCategoryMethods methodSet = this.AliasNameCategoryMethods;

            // check if this object will handle the methods itself.
            if (methodSet == null)
            {
                // An explicitly assigned handler takes precedence over this object implementing
                // the interface itself; a subclass can therefore supply the methods without
                // setting the property.
                methodSet = this as IAliasNameCategoryMethods;
            }

            // check if no methods are supported.
            if (methodSet == null)
            {
                // The synchronous path reports a missing handler as BadUserAccessDenied, whereas
                // the asynchronous path reports the same condition as BadNotImplemented.
                return StatusCodes.BadUserAccessDenied;
            }

            // check if the FindAlias method is being called.
            if (methodHandle.MethodDeclarationId == MethodIds.AliasNameCategoryType_FindAlias)
            {
                    // allocate the output arguments.

                    // call the method.
                    AliasNameDataType[] aliasNodeList = null;
                    // Input arguments are read by position without a count check, so the caller
                    // must pass at least two. A null first argument is passed to the handler as a
                    // null string rather than an empty one.
                    StatusCode __result = methodSet.FindAlias(context,
                                this,
                        inputArguments[0].IsNull?null:inputArguments[0].ToString(),
                        inputArguments[1].ToNodeId(),
                        out aliasNodeList);

                // The output slot is written only on success, so outputArguments must already
                // contain at least one element; on failure it keeps whatever the caller put there.
                if (__result.IsGood())
                {
                    outputArguments[0] = new Variant(aliasNodeList);
                }

                return __result;
            }

            // method not supported.
            return StatusCodes.BadMethodInvalid;
        }

        /// <summary>
        /// Gets or sets the object that provides the implementation of the AliasNameCategoryType methods.
        /// </summary>
        public IAliasNameCategoryMethods AliasNameCategoryMethods { get; set; }

        /// <summary>
        /// Gets or sets the object that provides the asynchronous implementation of the AliasNameCategoryType methods.
        /// </summary>
        public IAliasNameCategoryAsyncMethods AliasNameCategoryAsyncMethods { get; set; }

        /// <summary>
        /// Dispatches the method.
        /// </summary>
        public virtual async Task<CallMethodResult> DispatchMethodAsync(
            RequestContext context,
            MethodHandle methodHandle,
            IList<Variant> inputArguments)
        {
            // The assigned async handler wins over this object implementing the interface. The
            // sync and async handlers are chosen independently, so either may be present without
            // the other.
            IAliasNameCategoryAsyncMethods methodSet = this.AliasNameCategoryAsyncMethods ?? this as IAliasNameCategoryAsyncMethods;

            StatusCodeCollection inputArgumentResults = new StatusCodeCollection();
            VariantCollection outputArguments = new VariantCollection();
            StatusCode result;

            if (methodSet == null)
            {
                result = StatusCodes.BadNotImplemented;
            }
            else if (methodHandle.MethodDeclarationId == MethodIds.AliasNameCategoryType_FindAlias)
            {               
                FindAliasAsyncResult callResult = await methodSet.FindAliasAsync(context, this,
                        inputArguments[0].IsNull?null:inputArguments[0].ToString(),
                        inputArguments[1].ToNodeId(), context.CancellationToken).ConfigureAwait(false);

                result = callResult.StatusCode;

                // The alias list is appended only on success, so a failed call returns an empty
                // output collection rather than a null entry.
                if (result.IsGood())
                { outputArguments.Add(new Variant(callResult.AliasNodeList)); }
            }
            else
            {
                result = StatusCodes.BadMethodInvalid;
            }

            // InputArgumentResults is always returned empty; no per-argument status is produced on
            // this path.
            return new CallMethodResult { StatusCode = result, InputArgumentResults = inputArgumentResults, OutputArguments = outputArguments};
        }
        #endregion

        #region Result Classes

        /// <summary>
        /// The results for the FindAlias method.
        /// </summary>
        public struct FindAliasAsyncResult
        {
            public StatusCode StatusCode;
            public AliasNameDataType[] AliasNodeList;
        }

        #endregion
    }
    #endregion
}
