/*
 * Models a server-configuration object whose properties can be copied from a template and whose
 * methods are routed to a pluggable handler. The copy constructor builds either an instance
 * holding only a certificate-group folder or a copy of a template, cloning arrays and rebuilding
 * nested models. GetMethodDispatcher and GetAsyncMethodDispatcher return DispatchMethod and
 * DispatchMethodAsync. Each of these takes its handler from the ServerConfigurationMethods or
 * ServerConfigurationAsyncMethods property, or from the object itself when it implements the
 * matching interface. Each dispatcher compares the method declaration id against the same seven
 * ids, unpacks inputs by position, calls the handler and packs its outputs only on a good status.
 */
#region Using Directives
using System;
using System.Xml.Serialization;
using System.Collections.Generic;
using System.Threading.Tasks;
using NormeTra.UaBase;
using NormeTra.UaServer;
#endregion Using Directives

namespace NormeTra.UaServer
{
    /// <summary>
    /// A base type for Server Configuration management.
    /// </summary>
    [UaTypeDefinition(NodeId = 12581, NamespaceUri = "http://opcfoundation.org/UA/")]
    public class ServerConfigurationModel : BaseObjectModel, IMethodDispatcher
    {
        #region Constructors
        /// <summary cref="BaseModel()" />
        public ServerConfigurationModel() : this(null)
        {
        }

        /// <summary cref="BaseObjectModel(BaseObjectModel, DummyArgument)" />
        public ServerConfigurationModel(ServerConfigurationModel template, DummyArgument dummy = null) : base(template)
        {
            // A null template gives a fresh instance in which only CertificateGroups is created.
            // Every other property keeps its default (null for arrays and nullables, zero or false
            // for value types), and TransactionDiagnostics stays null.
            if (template == null)
            {
                CertificateGroups = new CertificateGroupFolderModel();
                // Returning here skips all the copy steps below, each of which dereferences
                // template.
                return;
            }

            if (template.ApplicationNames != null)
            {
                // Array.Clone makes a new array holding the same LocalizedText elements, so
                // replacing an element in one array leaves the other unchanged while the element
                // objects themselves stay shared.
                ApplicationNames = template.ApplicationNames.Clone() as global::NormeTra.UaBase.LocalizedText[];
            }

            // When the template holds null, the setter is not called at all and the backing field
            // keeps its default null; the same pattern covers every nullable member below.
            if (template.ApplicationType != null)
            {
                ApplicationType = template.ApplicationType;
            }

            if (template.ApplicationUri != null)
            {
                ApplicationUri = template.ApplicationUri;
            }

            // CertificateGroups is always rebuilt through its own copy constructor, so the new
            // instance gets its own folder model rather than sharing the template's.
            CertificateGroups = new CertificateGroupFolderModel(template.CertificateGroups);
            if (template.HasSecureElement != null)
            {
                HasSecureElement = template.HasSecureElement;
            }

            if (template.InApplicationSetup != null)
            {
                InApplicationSetup = template.InApplicationSetup;
            }

            // Value-type members have no unset state, so they are copied unconditionally; a
            // template value of 0 or false is carried over as is.
            MaxTrustListSize = template.MaxTrustListSize;
            MulticastDnsEnabled = template.MulticastDnsEnabled;
            if (template.ProductUri != null)
            {
                ProductUri = template.ProductUri;
            }

            // A null array stays null; otherwise the copy gets a shallow clone, which for strings
            // behaves like a full copy because strings are immutable.
            ServerCapabilities = (template.ServerCapabilities == null) ? null : template.ServerCapabilities.Clone() as string[];
            SupportedPrivateKeyFormats = (template.SupportedPrivateKeyFormats == null) ? null : template.SupportedPrivateKeyFormats.Clone() as string[];
            if (template.SupportsTransactions != null)
            {
                SupportsTransactions = template.SupportsTransactions;
            }

            if (template.TransactionDiagnostics != null)
            {
                // TransactionDiagnostics is rebuilt only when the template has one; otherwise the
                // copy keeps null instead of getting an empty model, unlike CertificateGroups.
                TransactionDiagnostics = new TransactionDiagnosticsModel(template.TransactionDiagnostics);
            }
        }
        #endregion Constructors

        #region Public Methods
        /// <summary cref="IMethodDispatcher.GetMethodDispatcher(RequestContext, NodeId, NodeId)" />
        public virtual CallMethodEventHandler GetMethodDispatcher(RequestContext context, NodeId objectId, NodeId methodId)
        {
            // The same handler is returned for every objectId and methodId; the operation is
            // chosen later inside DispatchMethod by comparing MethodDeclarationId.
            return DispatchMethod;
        }

        /// <summary cref="IMethodDispatcher.GetAsyncMethodDispatcher(RequestContext, NodeId, NodeId)" />
        public virtual CallAsyncMethodEventHandler GetAsyncMethodDispatcher(RequestContext context, NodeId objectId, NodeId methodId)
        {
            // As with the synchronous case, objectId and methodId play no part in the choice;
            // DispatchMethodAsync does all the routing.
            return DispatchMethodAsync;
        }

        /// <summary cref="IMethodDispatcher.DispatchMethod(RequestContext, MethodHandle, IList{Variant}, List{StatusCode}, List{Variant})" />
        public virtual StatusCode DispatchMethod(
            RequestContext context,
            MethodHandle methodHandle,
            IList<Variant> inputArguments,
            List<StatusCode> inputArgumentResults,
            List<Variant> outputArguments)
        {
            // find the method implementation.
            IServerConfigurationMethods methods = ServerConfigurationMethods;
            
            // The ServerConfigurationMethods property takes priority; a subclass that implements
            // IServerConfigurationMethods itself is used only while that property is null.
            if (methods == null)
            {
                methods = this as IServerConfigurationMethods;
            }

            if (methods == null)
            {
                // Without any handler the synchronous path reports BadNotImplemented, as the
                // async path does.
                return StatusCodes.BadNotImplemented;
            }

            // Declaration ids are tested in a fixed chain and the first match returns.
            // ApplyChanges and CancelChanges take no inputs and produce no outputs, so only the
            // handler's status is passed back.
            if (methodHandle.MethodDeclarationId == MethodIds.ServerConfigurationType_ApplyChanges)
            {
				StatusCode result = methods.ApplyChanges(
					context,
					this);
				return result;
            }
            if (methodHandle.MethodDeclarationId == MethodIds.ServerConfigurationType_CancelChanges)
            {
				StatusCode result = methods.CancelChanges(
					context,
					this);
				return result;
            }
            if (methodHandle.MethodDeclarationId == MethodIds.ServerConfigurationType_CreateSigningRequest)
            {
				// Inputs are read by fixed position: 0 and 1 as node ids, 2 as a string, 3 as a
				// boolean, 4 as a byte string, so inputArguments must hold at least five entries.
				// A null variant at position 2 becomes a null string rather than whatever ToString
				// would return.
				byte[] certificateRequest;
				StatusCode result = methods.CreateSigningRequest(
					context,
					this,
					inputArguments[0].ToNodeId(),
					inputArguments[1].ToNodeId(),
					inputArguments[2].IsNull ? (string)null : inputArguments[2].ToString(),
					inputArguments[3].ToBoolean(),
					inputArguments[4].ToByteString(),
					out certificateRequest);
				// Outputs are assigned by index, so the caller must pass an outputArguments list
				// that already has at least one slot. On a bad status that slot is left as the
				// caller supplied it.
				if (result.IsGood())
				{
					outputArguments[0] = new Variant(certificateRequest);
				}
				return result;
            }
            if (methodHandle.MethodDeclarationId == MethodIds.ServerConfigurationType_GetCertificates)
            {
				NodeId[] certificateTypeIds;
				byte[][] certificates;
				StatusCode result = methods.GetCertificates(
					context,
					this,
					inputArguments[0].ToNodeId(),
					out certificateTypeIds,
					out certificates);
				// Two outputs in fixed order, type ids at index 0 and certificates at index 1, so
				// outputArguments needs two slots here. Both arrays are passed through as the
				// handler returned them.
				if (result.IsGood())
				{
					outputArguments[0] = new Variant(certificateTypeIds);
					outputArguments[1] = new Variant(certificates);
				}
				return result;
            }
            if (methodHandle.MethodDeclarationId == MethodIds.ServerConfigurationType_GetRejectedList)
            {
				byte[][] certificates;
				StatusCode result = methods.GetRejectedList(
					context,
					this,
					out certificates);
				if (result.IsGood())
				{
					// The rejected certificates are the single output; as elsewhere, nothing is
					// written when the status is bad.
					outputArguments[0] = new Variant(certificates);
				}
				return result;
            }
            if (methodHandle.MethodDeclarationId == MethodIds.ServerConfigurationType_ResetToServerDefaults)
            {
				StatusCode result = methods.ResetToServerDefaults(
					context,
					this);
				return result;
            }
            if (methodHandle.MethodDeclarationId == MethodIds.ServerConfigurationType_UpdateCertificate)
            {
				// UpdateCertificate reads six inputs (indices 0 to 5). Position 3 is a byte-string
				// array, and position 4 is a string handled the same way as in
				// CreateSigningRequest, so a null variant gives null.
				bool applyChangesRequired;
				StatusCode result = methods.UpdateCertificate(
					context,
					this,
					inputArguments[0].ToNodeId(),
					inputArguments[1].ToNodeId(),
					inputArguments[2].ToByteString(),
					inputArguments[3].ToByteStringArray(),
					inputArguments[4].IsNull ? (string)null : inputArguments[4].ToString(),
					inputArguments[5].ToByteString(),
					out applyChangesRequired);
				if (result.IsGood())
				{
					// applyChangesRequired reaches the caller only on a good status. It reports
					// whether ApplyChanges must be called for the update to take effect.
					outputArguments[0] = new Variant(applyChangesRequired);
				}
				return result;
            }
            // Reached when a handler exists but the declaration id matches none of the seven ids.
            return StatusCodes.BadMethodInvalid;
        }

        /// <summary>
        /// The synchronous implementation of the server configuration methods.
        /// </summary>
        public IServerConfigurationMethods ServerConfigurationMethods { get; set; }

        /// <summary>
        /// The asynchronous implementation of the server configuration methods.
        /// </summary>
        public IServerConfigurationAsyncMethods ServerConfigurationAsyncMethods { get; set; }

        /// <summary cref="IMethodDispatcher.DispatchMethodAsync(RequestContext, MethodHandle, IList{Variant})" />
        public virtual async Task<CallMethodResult> DispatchMethodAsync(
            RequestContext context,
            MethodHandle methodHandle,
            IList<Variant> inputArguments)
        {
            // find the method implementation.
            IServerConfigurationAsyncMethods methods = ServerConfigurationAsyncMethods ?? this as IServerConfigurationAsyncMethods;
            // inputArgumentResults is created empty and returned unchanged; no per-argument status
            // is filled in on this path.
            StatusCodeCollection inputArgumentResults = new StatusCodeCollection();
            // Outputs are appended rather than indexed, so the order of the Add calls is the
            // output order, and a bad status leaves the collection empty.
            VariantCollection outputArguments = new VariantCollection();
            StatusCode statusCode;
            
            // Unlike the synchronous path, a single if/else chain sets one statusCode, so every
            // outcome, including a missing handler, ends in the same CallMethodResult
            // construction.
            if (methods == null)
            {
                statusCode = StatusCodes.BadNotImplemented;
            }

            else if (methodHandle.MethodDeclarationId == MethodIds.ServerConfigurationType_ApplyChanges)
            {
                // Each handler receives the request context's cancellation token.
                // ConfigureAwait(false) lets the continuation run without returning to a captured
                // synchronization context.
                statusCode = await methods.ApplyChangesAsync(
                    context,
                    this,
                    context.CancellationToken).ConfigureAwait(false);
            }
            else if (methodHandle.MethodDeclarationId == MethodIds.ServerConfigurationType_CancelChanges)
            {
                statusCode = await methods.CancelChangesAsync(
                    context,
                    this,
                    context.CancellationToken).ConfigureAwait(false);
            }
            else if (methodHandle.MethodDeclarationId == MethodIds.ServerConfigurationType_CreateSigningRequest)
            {
                // call the method.
				var result = await methods.CreateSigningRequestAsync(
					context,
					this,
					inputArguments[0].ToNodeId(),
					inputArguments[1].ToNodeId(),
					inputArguments[2].IsNull ? (string)null : inputArguments[2].ToString(),
					inputArguments[3].ToBoolean(),
					inputArguments[4].ToByteString(),
                    context.CancellationToken).ConfigureAwait(false);
				// The handler returns a struct that bundles the status with its payload; the
				// payload is read only when the status is good.
				statusCode = result.StatusCode;
                if (statusCode.IsGood())
                {
					outputArguments.Add(new Variant(result.CertificateRequest));
                }
            }
            else if (methodHandle.MethodDeclarationId == MethodIds.ServerConfigurationType_GetCertificates)
            {
                // call the method.
				var result = await methods.GetCertificatesAsync(
					context,
					this,
					inputArguments[0].ToNodeId(),
                    context.CancellationToken).ConfigureAwait(false);
				statusCode = result.StatusCode;
                if (statusCode.IsGood())
                {
					// Same order as the synchronous path: type ids first, then certificates.
					outputArguments.Add(new Variant(result.CertificateTypeIds));
					outputArguments.Add(new Variant(result.Certificates));
                }
            }
            else if (methodHandle.MethodDeclarationId == MethodIds.ServerConfigurationType_GetRejectedList)
            {
                // call the method.
				var result = await methods.GetRejectedListAsync(
					context,
					this,
                    context.CancellationToken).ConfigureAwait(false);
				statusCode = result.StatusCode;
                if (statusCode.IsGood())
                {
					outputArguments.Add(new Variant(result.Certificates));
                }
            }
            else if (methodHandle.MethodDeclarationId == MethodIds.ServerConfigurationType_ResetToServerDefaults)
            {
                statusCode = await methods.ResetToServerDefaultsAsync(
                    context,
                    this,
                    context.CancellationToken).ConfigureAwait(false);
            }
            else if (methodHandle.MethodDeclarationId == MethodIds.ServerConfigurationType_UpdateCertificate)
            {
                // call the method.
				var result = await methods.UpdateCertificateAsync(
					context,
					this,
					inputArguments[0].ToNodeId(),
					inputArguments[1].ToNodeId(),
					inputArguments[2].ToByteString(),
					inputArguments[3].ToByteStringArray(),
					inputArguments[4].IsNull ? (string)null : inputArguments[4].ToString(),
					inputArguments[5].ToByteString(),
                    context.CancellationToken).ConfigureAwait(false);
				statusCode = result.StatusCode;
                if (statusCode.IsGood())
                {
					// As in the synchronous path, the flag is the only output and is added only on
					// a good status.
					outputArguments.Add(new Variant(result.ApplyChangesRequired));
                }
            }
            else
            {
                // Unknown ids get BadMethodInvalid only after a handler was found; a missing
                // handler takes precedence with BadNotImplemented.
                statusCode = StatusCodes.BadMethodInvalid;
            }

            // The status, the empty input results and the outputs are wrapped together. An
            // exception thrown by a handler is not caught here and propagates to whoever awaits
            // this task.
            return new CallMethodResult()
            {
                StatusCode = statusCode,
                InputArgumentResults = inputArgumentResults,
                OutputArguments = outputArguments
            };
        }
        #endregion Public Methods

        #region Result Types
        /// <summary>
        /// The result of the asynchronous CreateSigningRequest call.
        /// </summary>
        public struct CreateSigningRequestAsyncResult
        {
            /// <summary>
            /// The status of the call.
            /// </summary>
            public StatusCode StatusCode;

            /// <summary>
            /// The created certificate signing request.
            /// </summary>
            public byte[] CertificateRequest;
        }

        /// <summary>
        /// The result of the asynchronous GetCertificates call.
        /// </summary>
        public struct GetCertificatesAsyncResult
        {
            /// <summary>
            /// The status of the call.
            /// </summary>
            public StatusCode StatusCode;

            /// <summary>
            /// The types of the returned certificates.
            /// </summary>
            public NodeId[] CertificateTypeIds;

            /// <summary>
            /// The returned certificates.
            /// </summary>
            public byte[][] Certificates;
        }

        /// <summary>
        /// The result of the asynchronous GetRejectedList call.
        /// </summary>
        public struct GetRejectedListAsyncResult
        {
            /// <summary>
            /// The status of the call.
            /// </summary>
            public StatusCode StatusCode;

            /// <summary>
            /// The rejected certificates.
            /// </summary>
            public byte[][] Certificates;
        }

        /// <summary>
        /// The result of the asynchronous UpdateCertificate call.
        /// </summary>
        public struct UpdateCertificateAsyncResult
        {
            /// <summary>
            /// The status of the call.
            /// </summary>
            public StatusCode StatusCode;

            /// <summary>
            /// Whether ApplyChanges must be called to apply the update.
            /// </summary>
            public bool ApplyChangesRequired;
        }
        #endregion Result Types
        #region Public Properties

        /// <summary>
        /// An array of localized names for the application at each supported locale id..
        /// </summary>
        [UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
        public global::NormeTra.UaBase.LocalizedText[] ApplicationNames
        {
            get
            {
                return m_ApplicationNames;
            }

            set
            {
                // Assignments go through SetField, which receives the backing field by reference
                // together with the property name; every field-backed property below follows the
                // same pattern.
                SetField(ref m_ApplicationNames, value, "ApplicationNames");
            }
        }

        /// <summary>
        /// The type of the application.
        /// </summary>
        [UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
        public Nullable<ApplicationType> ApplicationType
        {
            get
            {
                return m_ApplicationType;
            }

            set
            {
                SetField(ref m_ApplicationType, value, "ApplicationType");
            }
        }

        /// <summary>
        /// The globally unique identifier for the application instance.
        /// </summary>
        [UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
        public string ApplicationUri
        {
            get
            {
                return m_ApplicationUri;
            }

            set
            {
                SetField(ref m_ApplicationUri, value, "ApplicationUri");
            }
        }

        /// <summary>
        /// Contains the trust list groups and certificates.
        /// </summary>
        [UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
        public CertificateGroupFolderModel CertificateGroups { get; set; }

        /// <summary>
        /// Whether the application instance has a secure element.
        /// </summary>
        [UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
        public Nullable<bool> HasSecureElement
        {
            get
            {
                return m_HasSecureElement;
            }

            set
            {
                SetField(ref m_HasSecureElement, value, "HasSecureElement");
            }
        }

        /// <summary>
        /// Shall be true if the ApplyChanges Method must be called to apply changes to
        /// the ServerConfiguration. The Server sets this flag to False following the
        /// successful completion of the ApplyChanges Method
        /// </summary>
        [UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
        public Nullable<bool> InApplicationSetup
        {
            get
            {
                return m_InApplicationSetup;
            }

            set
            {
                // Nothing in the dispatch code writes this flag. Handlers receive this object as
                // an argument, so any change after ApplyChanges has to come from the handler.
                SetField(ref m_InApplicationSetup, value, "InApplicationSetup");
            }
        }

        /// <summary>
        /// The maximum size of the trust list in bytes.
        /// </summary>
        [UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
        public uint MaxTrustListSize
        {
            get
            {
                return m_MaxTrustListSize;
            }

            set
            {
                SetField(ref m_MaxTrustListSize, value, "MaxTrustListSize");
            }
        }

        /// <summary>
        /// Whether multicast DNS is enabled.
        /// </summary>
        [UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
        public bool MulticastDnsEnabled
        {
            get
            {
                return m_MulticastDnsEnabled;
            }

            set
            {
                SetField(ref m_MulticastDnsEnabled, value, "MulticastDnsEnabled");
            }
        }

        /// <summary>
        /// The globally unique identifier for the product that the application instance represents.
        /// </summary>
        [UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
        public string ProductUri
        {
            get
            {
                return m_ProductUri;
            }

            set
            {
                SetField(ref m_ProductUri, value, "ProductUri");
            }
        }

        /// <summary>
        /// Combined server capabilities provided by the server
        /// </summary>
        [UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
        public string[] ServerCapabilities
        {
            get
            {
                return m_ServerCapabilities;
            }

            set
            {
                SetField(ref m_ServerCapabilities, value, "ServerCapabilities");
            }
        }

        /// <summary>
        /// A list of supported private key formats.
        /// </summary>
        [UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
        public string[] SupportedPrivateKeyFormats
        {
            get
            {
                return m_SupportedPrivateKeyFormats;
            }

            set
            {
                SetField(ref m_SupportedPrivateKeyFormats, value, "SupportedPrivateKeyFormats");
            }
        }

        /// <summary>
        /// Whether the server supports transactions.
        /// </summary>
        [UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
        public Nullable<bool> SupportsTransactions
        {
            get
            {
                return m_SupportsTransactions;
            }

            set
            {
                SetField(ref m_SupportsTransactions, value, "SupportsTransactions");
            }
        }

        /// <summary>
        /// Diagnostics information for transactions.
        /// </summary>
        [UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
        public TransactionDiagnosticsModel TransactionDiagnostics { get; set; }
        #endregion Public Properties

        #region Private Fields
        /// <summary>
        /// Backing fields for the properties routed through SetField. CertificateGroups and
        /// TransactionDiagnostics are auto-properties and have no field here.
        /// </summary>
        private global::NormeTra.UaBase.LocalizedText[] m_ApplicationNames;
        /// <summary>
        /// Nullable, so null can stand for an unset type; this is why the constructor copies it
        /// only when the template's value is not null.
        /// </summary>
        private Nullable<ApplicationType> m_ApplicationType;
        private string m_ApplicationUri;
        private Nullable<bool> m_HasSecureElement;
        private Nullable<bool> m_InApplicationSetup;
        /// <summary>
        /// Non-nullable, so a new instance starts at 0 and the constructor copies it without a null
        /// check.
        /// </summary>
        private uint m_MaxTrustListSize;
        private bool m_MulticastDnsEnabled;
        private string m_ProductUri;
        /// <summary>
        /// A string array whose instances are cloned by the copy constructor, so each copy owns its
        /// own array.
        /// </summary>
        private string[] m_ServerCapabilities;
        private string[] m_SupportedPrivateKeyFormats;
        private Nullable<bool> m_SupportsTransactions;
        #endregion Private Fields
    }
}
