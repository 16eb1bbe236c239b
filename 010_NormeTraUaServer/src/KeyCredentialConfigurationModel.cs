using System.Threading.Tasks;
using NormeTra.UaBase;
using NormeTra.UaSchema;

namespace NormeTra.UaServer
{

	#region KeyCredentialConfigurationFolderModel Class
	#region KeyCredentialConfigurationFolderModel Class Definition
	/// <summary>
	/// A folder containing KeyCredentials for the PubSub Subscriber to access decryption and signing keys.
	/// </summary>
	/// <remarks>
	/// <para>The KeyCredentialConfigurationFolder is an entry point for management of credentials used by the
	/// PubSub Subscriber to access decryption and signing keys.</para>
	/// </remarks>
	[UaTypeDefinition(NodeId = 17496u, NamespaceUri = Namespaces.OpcUa)]
	[UaAutoNodeVersion]
	public class KeyCredentialConfigurationFolderModel
	:
		FolderModel,
		System.Collections.Specialized.INotifyCollectionChanged,
		System.Collections.Generic.IEnumerable<KeyCredentialConfigurationModel>,
		IAsyncMethodDispatcher,
		IKeyCredentialConfigurationFolderAsyncMethods,
		IKeyCredentialConfigurationAsyncMethods,
		IMethodDispatcher
	{
		#region INotifyCollectionChanged Members
		/// <summary>
		/// Raised when the collection changes.
		/// </summary>
		public event System.Collections.Specialized.NotifyCollectionChangedEventHandler CollectionChanged;
		#endregion
		#region IEnumerable Members
		/// <summary>
		/// Returns an enumerator that can be used to iterate through the collection.
		/// </summary>
		public System.Collections.Generic.IEnumerator<KeyCredentialConfigurationModel> GetEnumerator()
		{
			return m_keyCredentials.GetEnumerator();
		}
		System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator()
		{
			return m_keyCredentials.GetEnumerator();
		}
		#endregion
		#region Private Fields
		private readonly IKeyCredentialStore m_store;
		private readonly System.Collections.Generic.List<KeyCredentialConfigurationModel> m_keyCredentials = new System.Collections.Generic.List<KeyCredentialConfigurationModel>();
		#endregion

		#region Constructors
		/// <summary>
		/// Initializes the node with its default attribute values.
		/// </summary>
		internal KeyCredentialConfigurationFolderModel(IKeyCredentialStore store)
		{
			m_store = store;
		}

		/// <summary>
		/// Initializes the node with its default attribute values.
		/// </summary>
		public KeyCredentialConfigurationFolderModel() : this(template: null)
		{
		}

		/// <summary>
		/// Initializes the node from a template.
		/// </summary>
		/// <param name="template">The template.</param>
		/// <param name="dummy">Not used.</param>
		public KeyCredentialConfigurationFolderModel(KeyCredentialConfigurationFolderModel template, DummyArgument dummy = null) : base(template, null)
		{
		}

		/// <summary>
		/// Populates the folder from store.
		/// </summary>
		/// <returns>Task.</returns>
		internal async Task PopulateFolderAsync()
		{
			var items = await m_store.GetItemsAsync(CancellationToken.None).KeepContext();

			foreach (var item in items)
			{
				// Each credential routes its async method calls back through this folder, so a
				// DeleteCredential on the credential node also removes it from m_keyCredentials.
				var credential = new KeyCredentialConfigurationModel(m_store, item)
				{
					KeyCredentialConfigurationAsyncMethods = this
				};

				m_keyCredentials.Add(credential);
			}

			// Reset is raised only when the store returned items; loading an empty store notifies
			// no one.
			if (items.Length > 0)
			{
				CollectionChanged?.Invoke(this, new System.Collections.Specialized.NotifyCollectionChangedEventArgs(System.Collections.Specialized.NotifyCollectionChangedAction.Reset));
			}
		}
		#endregion
		#region IKeyCredentialConfigurationFolderAsyncMethods Members
		/// <summary>
		/// Creates a new credential.
		/// </summary>
		/// <param name="context">The context.</param>
		/// <param name="model">The model.</param>
		/// <param name="Name">The Name.</param>
		/// <param name="ResourceUri">The ResourceUri.</param>
		/// <param name="ProfileUri">The ProfileUri.</param>
		/// <param name="EndpointUrls">The EndpointUrls.</param>
		#region CreateCredentialAsync Implementations
		async Task<KeyCredentialConfigurationFolderModel.CreateCredentialAsyncResult> IKeyCredentialConfigurationFolderAsyncMethods.CreateCredentialAsync(RequestContext context, KeyCredentialConfigurationFolderModel model, string Name, string ResourceUri, string ProfileUri, string[] EndpointUrls, System.Threading.CancellationToken cancellationToken)
		{
			// The URI checks throw before any store call, so invalid input never creates an item.
			if (ResourceUri == null)
			{
				throw new MethodCallArgumentException(nameof(ResourceUri), "The ResourceUri is null");
			}

			if (!System.Uri.IsWellFormedUriString(ResourceUri, System.UriKind.Absolute))
			{
				throw new MethodCallArgumentException(nameof(ResourceUri), "The ResourceUri is not well formed.");
			}

			if (ProfileUri == null)
			{
				throw new MethodCallArgumentException(nameof(ProfileUri), "The ProfileUri is null");
			}

			if (!System.Uri.IsWellFormedUriString(ProfileUri, System.UriKind.Absolute))
			{
				throw new MethodCallArgumentException(nameof(ProfileUri), "The ProfileUri is not well formed.");
			}

			// Names are compared with ordinal string equality. A duplicate returns
			// BadBrowseNameDuplicated without touching the store.
			if (System.Linq.Enumerable.Any(m_keyCredentials, k => k.Name == Name))
			{
				return new KeyCredentialConfigurationFolderModel.CreateCredentialAsyncResult()
				{
					StatusCode = StatusCodes.BadBrowseNameDuplicated
				};
			}

			// The store item is created before the model is added to the list. If the store
			// throws, the folder and its listeners see no change.
			var item = await m_store.CreateItemAsync(Name, ResourceUri, ProfileUri, EndpointUrls, cancellationToken).KeepContext();

			var credential = new KeyCredentialConfigurationModel(m_store, item)
			{
				KeyCredentialConfigurationAsyncMethods = this
			};

			m_keyCredentials.Add(credential);

			CollectionChanged?.Invoke(this, new System.Collections.Specialized.NotifyCollectionChangedEventArgs(System.Collections.Specialized.NotifyCollectionChangedAction.Add, credential));

			return new KeyCredentialConfigurationFolderModel.CreateCredentialAsyncResult()
			{
				CredentialNodeId = credential.NodeId
			};
		}
		#endregion

		#endregion
		#region IKeyCredentialConfigurationAsyncMethods Members

		/// <summary>
		/// Deletes a credential.
		/// </summary>
		/// <param name="context">The context.</param>
		/// <param name="model">The credential.</param>
		#region DeleteCredentialAsync Implementations
		async Task<StatusCode> IKeyCredentialConfigurationAsyncMethods.DeleteCredentialAsync(RequestContext context, KeyCredentialConfigurationModel model, System.Threading.CancellationToken cancellationToken)
		{
			// Removal from the list comes first, so a second delete of the same model returns
			// BadNotFound and the store deletion runs only once. The Remove event is raised before
			// the store call. If DeleteItemAsync throws, the model is already gone from the
			// folder.
			if (m_keyCredentials.Remove(model))
			{
				// Detaches the synchronous method hook from the removed model.
				model.KeyCredentialConfigurationMethods = null;

				CollectionChanged?.Invoke(this, new System.Collections.Specialized.NotifyCollectionChangedEventArgs(System.Collections.Specialized.NotifyCollectionChangedAction.Remove, model));

				await model.DeleteCredentialAsync(cancellationToken).KeepContext();
				return StatusCodes.Good;
			}

			return StatusCodes.BadNotFound;
		}
		#endregion

		/// <summary>
		/// Returns a key to encrypt the secret of the credentials associated with the model.
		/// </summary>
		/// <param name="context">The context.</param>
		/// <param name="model">The model.</param>
		/// <param name="CredentialId">The CredentialId.</param>
		/// <param name="RequestedSecurityPolicyUri">The RequestedSecurityPolicyUri.</param>
		#region GetEncryptingKeyAsync Implementations
		Task<KeyCredentialConfigurationModel.GetEncryptingKeyAsyncResult> IKeyCredentialConfigurationAsyncMethods.GetEncryptingKeyAsync(RequestContext context, KeyCredentialConfigurationModel model, string CredentialId, string RequestedSecurityPolicyUri, System.Threading.CancellationToken cancellationToken)
		{
			return model.GetEncryptingKeyAsync(context, CredentialId, RequestedSecurityPolicyUri, cancellationToken);
		}
		#endregion

		/// <summary>
		/// updates a credentials using a key that can only be decrypted by a trusted Administrator.
		/// </summary>
		/// <param name="context">The context.</param>
		/// <param name="model">The model.</param>
		/// <param name="CredentialId">The CredentialId.</param>
		/// <param name="CredentialSecret">The CredentialSecret.</param>
		/// <param name="CertificateThumbprint">The CertificateThumbprint.</param>
		/// <param name="SecurityPolicyUri">The SecurityPolicyUri.</param>
		#region UpdateCredentialAsync Implementations
		Task<StatusCode> IKeyCredentialConfigurationAsyncMethods.UpdateCredentialAsync(RequestContext context, KeyCredentialConfigurationModel model, string CredentialId, byte[] CredentialSecret, string CertificateThumbprint, string SecurityPolicyUri, System.Threading.CancellationToken cancellationToken)
		{
			return model.UpdateCredentialAsync(context, CredentialId, CredentialSecret, CertificateThumbprint, SecurityPolicyUri, cancellationToken);
		}
		#endregion

		#endregion
		#region IMethodDispatcher Members

		/// <summary>
		/// Returns a dispatcher for the method.
		/// </summary>
		/// <param name="context">The context.</param>
		/// <param name="objectId">The object id.</param>
		/// <param name="methodId">The method id.</param>
		/// <returns>The dispatcher for the method or null if the method is not supported.</returns>
		public virtual CallMethodEventHandler GetMethodDispatcher(RequestContext context, NodeId objectId, NodeId methodId)
		{
			// The same dispatcher is returned for every methodId. Unknown method declarations are
			// rejected inside the dispatcher with BadMethodInvalid.
			return DispatchMethod;
		}

		/// <summary>
		/// Returns an asynchronous dispatcher for the method.
		/// </summary>
		/// <param name="context">The context.</param>
		/// <param name="objectId">The object id.</param>
		/// <param name="methodId">The method id.</param>
		/// <returns>The dispatcher for the method.</returns>
		public virtual CallAsyncMethodEventHandler GetAsyncMethodDispatcher(RequestContext context, NodeId objectId, NodeId methodId)
		{
			return DispatchMethodAsync;
		}
		#endregion

		#region CreateCredential Method Members
		/// <summary>
		/// Returns the methods (used for Add nodes to the AddressSpace)
		/// </summary>
		public IKeyCredentialConfigurationFolderMethods KeyCredentialConfigurationFolderMethods { get; set; }

		/// <summary>
		/// Returns the methods (used for Add nodes to the AddressSpace)
		/// </summary>
		public IKeyCredentialConfigurationFolderAsyncMethods KeyCredentialConfigurationFolderAsyncMethods { get; set; }

		/// <summary>
		/// Calls the method.
		/// </summary>
		public virtual StatusCode DispatchMethod(
			RequestContext context,
			MethodHandle methodHandle,
			System.Collections.Generic.IList<Variant> inputArguments,
			System.Collections.Generic.List<StatusCode> inputArgumentResults,
			System.Collections.Generic.List<Variant> outputArguments)
		{
			IKeyCredentialConfigurationFolderMethods method = KeyCredentialConfigurationFolderMethods;

			if (method == null)
			{
				method = this as IKeyCredentialConfigurationFolderMethods;
			}

			if (method == null)			{
				return StatusCodes.BadUserAccessDenied;
			}

			if (methodHandle.MethodDeclarationId == MethodIds.KeyCredentialConfigurationFolderType_CreateCredential)
			{
				NodeId CredentialNodeId;
				// Null Variants become null strings, so the implementation's null checks still
				// apply. Arguments are read by position: Name, ResourceUri, ProfileUri,
				// EndpointUrls.
				StatusCode result = method.CreateCredential(
					context,
					this,
					((inputArguments[0].IsNull)?null:inputArguments[0].ToString()),
					((inputArguments[1].IsNull)?null:inputArguments[1].ToString()),
					((inputArguments[2].IsNull)?null:inputArguments[2].ToString()),
					inputArguments[3].ToStringArray(),
					out CredentialNodeId);

				if (result.IsGood())
				{
					// The indexer assignment requires outputArguments to be pre-sized by the
					// caller, or List throws ArgumentOutOfRangeException. The output is written
					// only when the call succeeds.
					outputArguments[0] = new Variant(CredentialNodeId);
				}
				return result;
			}

			return StatusCodes.BadMethodInvalid;
		}
		#endregion

		#region IAsyncMethodDispatcher Members

		/// <summary>
		/// Calls the method without blocking a thread.
		/// </summary>
		public virtual async Task<CallMethodResult> DispatchMethodAsync(
			RequestContext context,
			MethodHandle methodHandle,
			System.Collections.Generic.IList<Variant> inputArguments)
		{
			var callMethod = KeyCredentialConfigurationFolderAsyncMethods ?? this;

			var inputArgumentResults = new StatusCodeCollection();
			var outputArguments = new VariantCollection();

			StatusCode result;

			if (callMethod == null)
			{
				result = StatusCodes.BadNotImplemented;
			}
			else if (methodHandle.MethodDeclarationId == MethodIds.KeyCredentialConfigurationFolderType_CreateCredential)
			{
				var output = await callMethod.CreateCredentialAsync(
					context,
					this,
					((inputArguments[0].IsNull)?null:inputArguments[0].ToString()),
					((inputArguments[1].IsNull)?null:inputArguments[1].ToString()),
					((inputArguments[2].IsNull)?null:inputArguments[2].ToString()),
					inputArguments[3].ToStringArray(),
					context.CancellationToken).ConfigureAwait(false);

				result = output.StatusCode;

				if (result.IsGood())
				{
					// On failure the output collection stays empty. InputArgumentResults is always
					// returned empty.
					outputArguments.Add(new Variant(output.CredentialNodeId));
				}
			}
			else
			{
				result = StatusCodes.BadMethodInvalid;
			}

			return new CallMethodResult()
			{
				StatusCode = result,
				InputArgumentResults = inputArgumentResults,
				OutputArguments = outputArguments
			};
		}
		#endregion

		#region CreateCredentialAsyncResult Structure
		/// <summary>
		/// Stores the results for the CreateCredentialAsync method call.
		/// </summary>
		public struct CreateCredentialAsyncResult
		{
			/// <summary>
			/// The status code.
			/// </summary>
			public StatusCode StatusCode;

			/// <summary>
			/// The credentialNodeId.
			/// </summary>
			public NodeId CredentialNodeId;
		}
		#endregion
	}
	#endregion
	#endregion
	#region KeyCredentialConfigurationModel Class
	#region KeyCredentialConfigurationModel Class Definition
	/// <summary>
	/// A KeyCredential used by the PubSub Subscriber to access decryption and signing keys.
	/// </summary>
	/// <remarks>
	/// <para>TheKeyCredentialConfigurationType object is a data structure that provides information
	/// about a credential that can be used by a PubSub Subscriber to access a SecurityKeyServices.</para>
	/// </remarks>
	[UaTypeDefinition(NodeId = 18001u, NamespaceUri = Namespaces.OpcUa)]
	public class KeyCredentialConfigurationModel
	:
		BaseObjectModel,
		IAsyncMethodDispatcher,
		IMethodDispatcher
	{
		#region Private Fields
		private readonly IKeyCredentialStoreItem m_storeItem;
		private readonly IKeyCredentialStore m_store;
		private string m_CredentialId;
		private string[] m_EndpointUrls;
		private string m_ProfileUri;
		private string m_ResourceUri;
		private StatusCode? m_ServiceStatus;
		#endregion

		#region Public Properties
		/// <summary>
		/// The name of the item.
		/// </summary>
		public string Name { get { return m_storeItem.Name; } }

		/// <summary>
		/// The id for this node.
		/// </summary>
		[UaInstanceDeclaration(IsAttribute = true, AttributeId = (uint)Attributes.NodeId)]
		public NodeId NodeId { get; set; }

		internal System.Guid Id { get; private set; }

		/// <summary>
		/// The credential id.
		/// </summary>
		[UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
		public string CredentialId
		{
			get { return m_CredentialId; }
			set { this.SetField(ref m_CredentialId, value, "CredentialId"); }
		}

		/// <summary>
		/// The endpoint urls.
		/// </summary>
		[UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
		public string[] EndpointUrls
		{
			get { return m_EndpointUrls; }
			set { this.SetField(ref m_EndpointUrls, value, "EndpointUrls"); }
		}

		/// <summary>
		/// The profile uri.
		/// </summary>
		[UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
		public string ProfileUri
		{
			get { return m_ProfileUri; }
			set { this.SetField(ref m_ProfileUri, value, "ProfileUri"); }
		}

		/// <summary>
		/// The resource uri.
		/// </summary>
		[UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
		public string ResourceUri
		{
			get { return m_ResourceUri; }
			set { this.SetField(ref m_ResourceUri, value, "ResourceUri"); }
		}

		/// <summary>
		/// The service status.
		/// </summary>
		[UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
		public StatusCode? ServiceStatus
		{
			get { return m_ServiceStatus; }
			set { this.SetField(ref m_ServiceStatus, value, "ServiceStatus"); }
		}
		#endregion

		#region Constructors
		/// <summary>
		/// Initializes the node with its default attribute values.
		/// </summary>
		internal KeyCredentialConfigurationModel(IKeyCredentialStore store, IKeyCredentialStoreItem storeItem)
		{
			m_store = store;
			m_storeItem = storeItem;

			ProfileUri = storeItem.ProfileUri;
			ResourceUri = storeItem.ResourceUri;
			EndpointUrls = storeItem.EndpointUrls;
			// Id is generated per instance and not read from the store item, so every load of the
			// folder gives each credential a new Id.
			Id = System.Guid.NewGuid();
			// A credential starts as BadOutOfService until something else sets ServiceStatus.
			ServiceStatus = StatusCodes.BadOutOfService;
		}

		/// <summary>
		/// Initializes the node with its default attribute values.
		/// </summary>
		public KeyCredentialConfigurationModel() : this(template: null)
		{
		}

		/// <summary>
		/// Initializes the node from a template.
		/// </summary>
		/// <param name="template">The template.</param>
		/// <param name="dummy">Not used.</param>
		public KeyCredentialConfigurationModel(KeyCredentialConfigurationModel template, DummyArgument dummy = null) : base(template, null)
		{
			if (template != null)
			{
				if (template.CredentialId != null)
				{
					CredentialId = template.CredentialId.Clone() as string;
				}

				if (template.EndpointUrls != null)
				{
					// Array Clone is a shallow copy, so the new model does not share the
					// template's array, although the strings themselves are shared.
					EndpointUrls = template.EndpointUrls.Clone() as string[];
				}

				ProfileUri = (template.ProfileUri == null) ? null : template.ProfileUri.Clone() as string;
				ResourceUri = (template.ResourceUri == null) ? null : template.ResourceUri.Clone() as string;

				// ServiceStatus is copied only when the template has a value; otherwise the
				// default is kept.
				if (template.ServiceStatus.HasValue)
				{
					ServiceStatus = template.ServiceStatus;
				}
			}
		}
		#endregion

		#region Public Methods

		/// <summary>
		/// Gets the encrypting key.
		/// </summary>
		/// <param name="context">The context.</param>
		/// <param name="CredentialId">The credentialId.</param>
		/// <param name="RequestedSecurityPolicyUri">The RequestedSecurityPolicyUri.</param>
		#region GetEncryptingKey Methods
		internal System.Threading.Tasks.Task<KeyCredentialConfigurationModel.GetEncryptingKeyAsyncResult> GetEncryptingKeyAsync(RequestContext context, string CredentialId, string RequestedSecurityPolicyUri, System.Threading.CancellationToken cancellationToken)
		{
			// An empty CredentialId is rejected by throwing, while a missing certificate is
			// reported as BadNoValidCertificates.
			if (string.IsNullOrEmpty(CredentialId))
			{
				throw new MethodCallArgumentException(nameof(CredentialId), "CredentialId may not be null or empty.");
			}

			// The returned policy may differ from the requested one, because FindBestEndpoint
			// falls back to the highest-level endpoint. Callers must use RevisedSecurityPolicyUri
			// rather than assume their request was honoured.
			var endpoint = FindBestEndpoint(((ServerBase)context.Server).Application.Endpoints, RequestedSecurityPolicyUri);

			if (endpoint == null)
			{
				return System.Threading.Tasks.Task.FromResult(new KeyCredentialConfigurationModel.GetEncryptingKeyAsyncResult()
				{
					StatusCode = StatusCodes.BadNoValidCertificates
				});
			}

			// The endpoint's server certificate is returned as the key. The client encrypts the
			// secret with it, and UpdateCredentialAsync later decrypts it with the certificate
			// found by thumbprint.
			return System.Threading.Tasks.Task.FromResult(new KeyCredentialConfigurationModel.GetEncryptingKeyAsyncResult()
			{
				RevisedSecurityPolicyUri = endpoint.SecurityPolicyUri,
				PublicKey = endpoint.ServerCertificate
			});
		}

		/// <summary>
		/// Drops endpoints with SecurityLevel 0 and walks the rest in ascending level order,
		/// overwriting the candidate each time. The first endpoint whose policy equals the
		/// requested one stops the walk. Without such a match, the highest-level endpoint is
		/// returned. For example, with levels 1 (policy A), 3 (policy B) and 5 (policy C), a
		/// request for B returns level 3 and a request for D returns level 5. If no endpoint has a
		/// level above 0, the result is null.
		/// </summary>
		private static EndpointDescription FindBestEndpoint(System.Collections.Generic.IList<EndpointDescription> endpoints, string RequestedSecurityPolicyUri)
		{
			var ordered = System.Linq.Enumerable.OrderBy(System.Linq.Enumerable.Where(endpoints, e => e.SecurityLevel > 0), e => e.SecurityLevel);

			EndpointDescription bestMatch = null;

			foreach (var endpoint in ordered)
			{
				bestMatch = endpoint;

				if (endpoint.SecurityPolicyUri == RequestedSecurityPolicyUri)
				{
					break;
				}
			}

			return bestMatch;
		}
		#endregion

		/// <summary>
		/// Updates the credential.
		/// </summary>
		/// <param name="context">The context.</param>
		/// <param name="CredentialId">The credential id.</param>
		/// <param name="CredentialSecret">The CredentialSecret.</param>
		/// <param name="CertificateThumbprint">The CertificateThumbprint.</param>
		/// <param name="SecurityPolicyUri">The SecurityPolicyUri.</param>
		#region UpdateCredential Methods
		internal async System.Threading.Tasks.Task<StatusCode> UpdateCredentialAsync(RequestContext context, string CredentialId, byte[] CredentialSecret, string CertificateThumbprint, string SecurityPolicyUri, System.Threading.CancellationToken cancellationToken)
		{
			// An empty SecurityPolicyUri means the secret arrived unencrypted. It is stored as
			// given, with no thumbprint or certificate checks.
			if (string.IsNullOrEmpty(SecurityPolicyUri))
			{
				// A fresh Id is assigned before the store call, so it changes even if
				// UpdateItemAsync throws. ToKeyCredentialAsync passes this Id to the store.
				Id = System.Guid.NewGuid();
				await m_store.UpdateItemAsync(m_storeItem, CredentialId, CredentialSecret, cancellationToken).KeepContext();
				return StatusCodes.Good;
			}

			if (string.IsNullOrEmpty(CertificateThumbprint))
			{
				throw new MethodCallArgumentException(nameof(CertificateThumbprint), "The thumbprint may not be null or empty.");
			}

			var certificate = FindCertificate(((ServerBase)context.Server).Application.Endpoints, CertificateThumbprint, SecurityPolicyUri);

			if (certificate == null)
			{
				return StatusCodes.BadNoValidCertificates;
			}

			// Decryption uses the server certificate matching both the thumbprint and the policy.
			// A failure is reported as a status code rather than an exception, and the stored
			// credential is left untouched.
			if (!EncryptedSecret.TryDecrypt(CredentialSecret, context.SecurityProvider, certificate, new MessageContext(), out var secret))
			{
				return StatusCodes.BadDecodingError;
			}

			// Only the decrypted secret is stored, never the encrypted CredentialSecret.
			Id = System.Guid.NewGuid();
			await m_store.UpdateItemAsync(m_storeItem, CredentialId, secret.Secret, cancellationToken).KeepContext();
			return StatusCodes.Good;
		}

		/// <summary>
		/// Walks endpoints in descending SecurityLevel order, skipping level 0. It returns the
		/// certificate of the first endpoint whose policy matches and whose UserData is an
		/// EndpointConfiguration. When several endpoints share a policy, the highest-level one
		/// wins. An empty thumbprint accepts any certificate, but UpdateCredentialAsync rejects
		/// empty thumbprints before calling this.
		/// </summary>
		private static ICertificate FindCertificate(System.Collections.Generic.IList<EndpointDescription> endpoints, string thumbprint, string securityPolicyUri)
		{
			var ordered = System.Linq.Enumerable.OrderByDescending(System.Linq.Enumerable.Where(endpoints, e => e.SecurityLevel > 0), e => e.SecurityLevel);

			foreach (var endpoint in ordered)
			{
				if (endpoint.SecurityPolicyUri != securityPolicyUri)
				{
					continue;
				}

				var configuration = endpoint.UserData as EndpointConfiguration;

				if (configuration == null)
				{
					continue;
				}

				var cert = configuration.Certificate;

				if (!string.IsNullOrEmpty(thumbprint) && cert.Thumbprint != thumbprint)
				{
					continue;
				}

				return cert;
			}

			return null;
		}
		#endregion

		/// <summary>
		/// Converts the key credential configuration to a key credential.
		/// </summary>
		/// <param name="cancellationToken">The cancellation token.</param>
		internal System.Threading.Tasks.Task<KeyCredential> ToKeyCredentialAsync(System.Threading.CancellationToken cancellationToken)
		{
			return m_store.GetKeyCredentialAsync(m_storeItem, Id, cancellationToken);
		}

		/// <summary>
		/// Deletes a credential.
		/// </summary>
		/// <param name="cancellationToken">The cancellation token.</param>
		internal System.Threading.Tasks.Task DeleteCredentialAsync(System.Threading.CancellationToken cancellationToken)
		{
			return m_store.DeleteItemAsync(m_storeItem, cancellationToken);
		}
		#endregion

		#region IMethodDispatcher Members

		/// <summary>
		/// Returns a dispatcher for the method.
		/// </summary>
		/// <param name="context">The context.</param>
		/// <param name="objectId">The object id.</param>
		/// <param name="methodId">The method id.</param>
		/// <returns>The dispatcher for the method.</returns>
		public virtual CallMethodEventHandler GetMethodDispatcher(RequestContext context, NodeId objectId, NodeId methodId)
		{
			return DispatchMethod;
		}

		/// <summary>
		/// Returns an asynchronous dispatcher for the method.
		/// </summary>
		/// <param name="context">The context.</param>
		/// <param name="objectId">The object id.</param>
		/// <param name="methodId">The method id.</param>
		/// <returns>The dispatcher for the method.</returns>
		public virtual CallAsyncMethodEventHandler GetAsyncMethodDispatcher(RequestContext context, NodeId objectId, NodeId methodId)
		{
			return DispatchMethodAsync;
		}
		#endregion

		#region GetEncryptingKey Method Members
		/// <summary>
		/// Returns the methods (used for Add nodes to the AddressSpace)
		/// </summary>
		public IKeyCredentialConfigurationMethods KeyCredentialConfigurationMethods { get; set; }

		/// <summary>
		/// Returns the methods (used for Add nodes to the AddressSpace)
		/// </summary>
		public IKeyCredentialConfigurationAsyncMethods KeyCredentialConfigurationAsyncMethods { get; set; }

		/// <summary>
		/// Calls the method.
		/// </summary>
		public virtual StatusCode DispatchMethod(
			RequestContext context,
			MethodHandle methodHandle,
			System.Collections.Generic.IList<Variant> inputArguments,
			System.Collections.Generic.List<StatusCode> inputArgumentResults,
			System.Collections.Generic.List<Variant> outputArguments)
		{
			IKeyCredentialConfigurationMethods method = KeyCredentialConfigurationMethods;

			if (method == null)
			{
				method = this as IKeyCredentialConfigurationMethods;
			}

			if (method == null)
			{
				return StatusCodes.BadUserAccessDenied;
			}

			if (methodHandle.MethodDeclarationId == MethodIds.KeyCredentialConfigurationType_DeleteCredential)
			{
				return method.DeleteCredential(context, this);
			}

			if (methodHandle.MethodDeclarationId == MethodIds.KeyCredentialConfigurationType_GetEncryptingKey)
			{
				byte[] PublicKey;
				string RevisedSecurityPolicyUri;
				StatusCode result = method.GetEncryptingKey(
					context,
					this,
					((inputArguments[0].IsNull)?null:inputArguments[0].ToString()),
					((inputArguments[1].IsNull)?null:inputArguments[1].ToString()),
					out PublicKey,
					out RevisedSecurityPolicyUri);

				if (result.IsGood())
				{
					// Both outputs are written by index only on success, so outputArguments must
					// already hold two slots. PublicKey is wrapped as a byte sequence to produce a
					// ByteString Variant.
					outputArguments[0] = new Variant((System.Collections.Generic.IEnumerable<byte>)PublicKey);
					outputArguments[1] = new Variant(RevisedSecurityPolicyUri);
				}
				return result;
			}

			if (methodHandle.MethodDeclarationId == MethodIds.KeyCredentialConfigurationType_UpdateCredential)
			{
				// Arguments are read by position: CredentialId, CredentialSecret as a ByteString,
				// CertificateThumbprint, SecurityPolicyUri.
				return method.UpdateCredential(
					context,
					this,
					((inputArguments[0].IsNull)?null:inputArguments[0].ToString()),
					inputArguments[1].ToByteString(),
					((inputArguments[2].IsNull)?null:inputArguments[2].ToString()),
					((inputArguments[3].IsNull)?null:inputArguments[3].ToString()));
			}

			return StatusCodes.BadMethodInvalid;
		}

		/// <summary>
		/// Calls the method without blocking a thread.
		/// </summary>
		public virtual async Task<CallMethodResult> DispatchMethodAsync(
			RequestContext context,
			MethodHandle methodHandle,
			System.Collections.Generic.IList<Variant> inputArguments)
		{
			var callMethod = KeyCredentialConfigurationAsyncMethods ?? this as IKeyCredentialConfigurationAsyncMethods;

			var inputArgumentResults = new StatusCodeCollection();
			var outputArguments = new VariantCollection();

			StatusCode result;

			if (callMethod == null)
			{
				result = StatusCodes.BadNotImplemented;
			}
			else if (methodHandle.MethodDeclarationId == MethodIds.KeyCredentialConfigurationType_DeleteCredential)
			{
				result = await callMethod.DeleteCredentialAsync(
					context,
					this,
					context.CancellationToken).ConfigureAwait(false);

			}
			else if (methodHandle.MethodDeclarationId == MethodIds.KeyCredentialConfigurationType_GetEncryptingKey)
			{
				var output = await callMethod.GetEncryptingKeyAsync(
					context,
					this,
					((inputArguments[0].IsNull)?null:inputArguments[0].ToString()),
					((inputArguments[1].IsNull)?null:inputArguments[1].ToString()),
					context.CancellationToken).ConfigureAwait(false);

				result = output.StatusCode;

				if (result.IsGood())
				{
					// The outputs are added in the order PublicKey, then RevisedSecurityPolicyUri,
					// and only on success.
					outputArguments.Add(new Variant((System.Collections.Generic.IEnumerable<byte>)output.PublicKey));
					outputArguments.Add(new Variant(output.RevisedSecurityPolicyUri));
				}
			}
			else if (methodHandle.MethodDeclarationId == MethodIds.KeyCredentialConfigurationType_UpdateCredential)
			{
				result = await callMethod.UpdateCredentialAsync(
					context,
					this,
					((inputArguments[0].IsNull)?null:inputArguments[0].ToString()),
					inputArguments[1].ToByteString(),
					((inputArguments[2].IsNull)?null:inputArguments[2].ToString()),
					((inputArguments[3].IsNull)?null:inputArguments[3].ToString()),
					context.CancellationToken).ConfigureAwait(false);

			}
			else
			{
				result = StatusCodes.BadMethodInvalid;
			}

			return new CallMethodResult()
			{
				StatusCode = result,
				InputArgumentResults = inputArgumentResults,
				OutputArguments = outputArguments
			};
		}
		#endregion

		#region GetEncryptingKeyAsyncResult Structure
		/// <summary>
		/// Stores the results for the GetEncryptingKeyAsync method call.
		/// </summary>
		public struct GetEncryptingKeyAsyncResult
		{
			/// <summary>
			/// The status code.
			/// </summary>
			public StatusCode StatusCode;

			/// <summary>
			/// The publicKey.
			/// </summary>
			public byte[] PublicKey;

			/// <summary>
			/// The revisedSecurityPolicyUri.
			/// </summary>
			public string RevisedSecurityPolicyUri;
		}
		#endregion
	}
	#endregion
	#endregion
}
