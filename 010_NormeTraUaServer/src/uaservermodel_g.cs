using System.Collections.Generic;

namespace NormeTra.UaServer
{
	#region PubSubKeyPushTargetModel Class
	#if NET48 || NET6_0_OR_GREATER
	[NormeTra.UaBase.UaTypeDefinition(NodeId=25337u, NamespaceUri="http://opcfoundation.org/UA/")]
	public class PubSubKeyPushTargetModel : BaseObjectModel , IMethodDispatcher
	{
		private System.String m_ApplicationUri;
		private System.String m_EndpointUrl;
		private System.DateTime m_LastPushErrorTime;
		private System.DateTime m_LastPushExecutionTime;
		private System.UInt16 m_RequestedKeyCount;
		private System.Double m_RetryInterval;
		private System.String m_SecurityPolicyUri;
		private NormeTra.UaBase.UserTokenPolicy m_UserTokenType;

		public PubSubKeyPushTargetModel() 
		: 
			this((PubSubKeyPushTargetModel)null) 
		{
		}

        /// <summary>
        /// Initializes the instance with a template.
        /// </summary>
        /// <param name="template">The template to use.</param>
		public PubSubKeyPushTargetModel(PubSubKeyPushTargetModel template, NormeTra.UaBase.DummyArgument dummy = null) 
        : 
            base(template, (NormeTra.UaBase.DummyArgument)null) 
        {
            if ((template != null))
			{
				ApplicationUri = (template.ApplicationUri == null) ? null : template.ApplicationUri.Clone() as System.String;
				EndpointUrl = (template.EndpointUrl == null) ? null : template.EndpointUrl.Clone() as System.String;
				LastPushErrorTime = (System.DateTime)((object)template.LastPushErrorTime);
				LastPushExecutionTime = (System.DateTime)((object)template.LastPushExecutionTime);
				RequestedKeyCount = (System.UInt16)((object)template.RequestedKeyCount);
				RetryInterval = (System.Double)((object)template.RetryInterval);
				SecurityPolicyUri = (template.SecurityPolicyUri == null) ? null : template.SecurityPolicyUri.Clone() as System.String;
				UserTokenType = ((object)template.UserTokenType == null) ? null : template.UserTokenType.Clone() as NormeTra.UaBase.UserTokenPolicy;
            }
        }
		#region Public Properties
		[NormeTra.UaBase.UaInstanceDeclaration(NamespaceUri="http://opcfoundation.org/UA/")]
		public System.String ApplicationUri
		{
			get { return this.m_ApplicationUri;}

			set { this.SetField(ref this.m_ApplicationUri, value, "ApplicationUri"); }

		}

		[NormeTra.UaBase.UaInstanceDeclaration(NamespaceUri="http://opcfoundation.org/UA/")]
		public System.String EndpointUrl
		{
			get { return this.m_EndpointUrl;}

			set { this.SetField(ref this.m_EndpointUrl, value, "EndpointUrl"); }

		}

		[NormeTra.UaBase.UaInstanceDeclaration(NamespaceUri="http://opcfoundation.org/UA/")]
		public System.DateTime LastPushErrorTime
		{
			get { return this.m_LastPushErrorTime;}

			set { this.SetField(ref this.m_LastPushErrorTime, value, "LastPushErrorTime"); }

		}

		[NormeTra.UaBase.UaInstanceDeclaration(NamespaceUri="http://opcfoundation.org/UA/")]
		public System.DateTime LastPushExecutionTime
		{
			get { return this.m_LastPushExecutionTime;}

			set { this.SetField(ref this.m_LastPushExecutionTime, value, "LastPushExecutionTime"); }

		}

		[NormeTra.UaBase.UaInstanceDeclaration(NamespaceUri="http://opcfoundation.org/UA/")]
		public System.UInt16 RequestedKeyCount
		{
			get { return this.m_RequestedKeyCount;}

			set { this.SetField(ref this.m_RequestedKeyCount, value, "RequestedKeyCount"); }

		}

		[NormeTra.UaBase.UaInstanceDeclaration(NamespaceUri="http://opcfoundation.org/UA/")]
		public System.Double RetryInterval
		{
			get { return this.m_RetryInterval;}

			set { this.SetField(ref this.m_RetryInterval, value, "RetryInterval"); }

		}

		[NormeTra.UaBase.UaInstanceDeclaration(NamespaceUri="http://opcfoundation.org/UA/")]
		public System.String SecurityPolicyUri
		{
			get { return this.m_SecurityPolicyUri;}

			set { this.SetField(ref this.m_SecurityPolicyUri, value, "SecurityPolicyUri"); }

		}

		[NormeTra.UaBase.UaInstanceDeclaration(NamespaceUri="http://opcfoundation.org/UA/")]
		public NormeTra.UaBase.UserTokenPolicy UserTokenType
		{
			get { return this.m_UserTokenType;}

			set { this.SetField(ref this.m_UserTokenType, value, "UserTokenType"); }

		}
		#endregion

		#region Method Dispatchers
		
		        /// <summary>
        /// Gets the method dispatcher used to dispatch method calls.
        /// </summary>
        /// <param name="context">The context.</param>
        /// <param name="objectId">The NodeId of the object that is the target of the method call.</param>
        /// <param name="methodId">The NodeId of the method to dispatch.</param>
        /// <returns>The delegate used to dispatch the call.</returns>
        public virtual CallMethodEventHandler GetMethodDispatcher(RequestContext context, NormeTra.UaBase.NodeId objectId, NormeTra.UaBase.NodeId methodId)
        {
            return new CallMethodEventHandler(DispatchMethod);
        }
		
		        /// <summary>
        /// Gets the method dispatcher used to dispatch method calls asynchronously.
        /// </summary>
        /// <param name="context">The context.</param>
        /// <param name="objectId">The NodeId of the object that is the target of the method call.</param>
        /// <param name="methodId">The NodeId of the method to dispatch.</param>
        /// <returns>The delegate used to dispatch the call.</returns>
        public virtual CallAsyncMethodEventHandler GetAsyncMethodDispatcher(RequestContext context, NormeTra.UaBase.NodeId objectId, NormeTra.UaBase.NodeId methodId)
        {
            return new CallAsyncMethodEventHandler(DispatchMethodAsync);
        }
		
        /// <summary>
        /// Calls the method associated with the handle.
        /// </summary>
        /// <param name="context">The context for the request.</param>
        /// <param name="methodHandle">The the method handle.</param>
        /// <param name="inputArguments">The input arguments.</param>
        /// <param name="inputArgumentResults">The validation errors for the input arguments.</param>
        /// <param name="outputArguments">The output arguments.</param>
        /// <returns>Any error.</returns>
        public virtual NormeTra.UaBase.StatusCode DispatchMethod(
        	RequestContext context,
        	MethodHandle methodHandle,
        	IList<NormeTra.UaBase.Variant> inputArguments,
        	List<NormeTra.UaBase.StatusCode> inputArgumentResults,
        	List<NormeTra.UaBase.Variant> outputArguments)
        {
        	var methods = PubSubKeyPushTargetMethods;

            if (methods == null)
            {
				methods = this as IPubSubKeyPushTargetMethods;

                if (methods == null)
                {
                    return NormeTra.UaBase.StatusCodes.BadUserAccessDenied;
                }
            }

        	NormeTra.UaBase.StatusCode status;
			
			if (methodHandle.MethodDeclarationId == NormeTra.UaBase.MethodIds.PubSubKeyPushTargetType_ConnectSecurityGroups)
		    {
                status = methods.ConnectSecurityGroups(
				    context,
				    this,
				    inputArguments[0].ToNodeIdArray(),
				    out var v1);

			    if (status.IsGood())
			    {
			    	outputArguments[0] = new NormeTra.UaBase.Variant(v1);
			    }

			    return status;
		    }
			
			if (methodHandle.MethodDeclarationId == NormeTra.UaBase.MethodIds.PubSubKeyPushTargetType_DisconnectSecurityGroups)
		    {
                status = methods.DisconnectSecurityGroups(
				    context,
				    this,
				    inputArguments[0].ToNodeIdArray(),
				    out var v2);

			    if (status.IsGood())
			    {
			    	outputArguments[0] = new NormeTra.UaBase.Variant(v2);
			    }

			    return status;
		    }
			
			if (methodHandle.MethodDeclarationId == NormeTra.UaBase.MethodIds.PubSubKeyPushTargetType_TriggerKeyUpdate)
		    {
                status = methods.TriggerKeyUpdate(
				    context,
				    this);

			    return status;
		    }

        	return NormeTra.UaBase.StatusCodes.BadMethodInvalid;
        }
		#endregion
		
		#region Async Method Dispatchers
		
        
		public IPubSubKeyPushTargetMethods PubSubKeyPushTargetMethods { get; set; }
		
		public IPubSubKeyPushTargetAsyncMethods PubSubKeyPushTargetAsyncMethods { get; set; }

		/// <summary>
        /// Calls the method associated with the handle.
        /// </summary>
        /// <param name="context">The context for the request.</param>
        /// <param name="methodHandle">The the method handle.</param>
        /// <param name="inputArguments">The input arguments.</param>
        /// <returns>Any error.</returns>
        public async virtual System.Threading.Tasks.Task<NormeTra.UaBase.CallMethodResult> DispatchMethodAsync(
            RequestContext context,
            MethodHandle methodHandle,
            IList<NormeTra.UaBase.Variant> inputArguments)
        {
            var methods = PubSubKeyPushTargetAsyncMethods ?? this as IPubSubKeyPushTargetAsyncMethods;
            var inputArgumentResults = new NormeTra.UaBase.StatusCodeCollection();
            var outputArguments = new NormeTra.UaBase.VariantCollection();

            if (methods == null)
            {
                return new NormeTra.UaBase.CallMethodResult
                {
                    StatusCode = NormeTra.UaBase.StatusCodes.BadNotImplemented,
                    InputArgumentResults = inputArgumentResults,
                    OutputArguments = outputArguments
                };
            }

            NormeTra.UaBase.StatusCode status;

			if (methodHandle.MethodDeclarationId == NormeTra.UaBase.MethodIds.PubSubKeyPushTargetType_ConnectSecurityGroups)
			{
	            var result = await methods.ConnectSecurityGroupsAsync(
	                context,
	                this,
                    inputArguments[0].ToNodeIdArray(),
					context.CancellationToken).ConfigureAwait(false);

                status = result.StatusCode;

				if (status.IsGood())
				{
	            	outputArguments.Add(new NormeTra.UaBase.Variant(result.ConnectResults));
				}
            }
			else
			if (methodHandle.MethodDeclarationId == NormeTra.UaBase.MethodIds.PubSubKeyPushTargetType_DisconnectSecurityGroups)
			{
	            var result = await methods.DisconnectSecurityGroupsAsync(
	                context,
	                this,
                    inputArguments[0].ToNodeIdArray(),
					context.CancellationToken).ConfigureAwait(false);

                status = result.StatusCode;

				if (status.IsGood())
				{
	            	outputArguments.Add(new NormeTra.UaBase.Variant(result.DisconnectResults));
				}
            }
			else
			if (methodHandle.MethodDeclarationId == NormeTra.UaBase.MethodIds.PubSubKeyPushTargetType_TriggerKeyUpdate)
			{
	            status = await methods.TriggerKeyUpdateAsync(
	                context,
	                this,
					context.CancellationToken).ConfigureAwait(false);

			}
			else
			{
                status =  NormeTra.UaBase.StatusCodes.BadMethodInvalid;
            }

            return new NormeTra.UaBase.CallMethodResult
            {
                StatusCode = status,
                InputArgumentResults = inputArgumentResults,
                OutputArguments = outputArguments
            };

        }
        
        	// Argument types used when returning async method calls.

			public struct ConnectSecurityGroupsAsyncResult
			{
				public NormeTra.UaBase.StatusCode StatusCode;
				public NormeTra.UaBase.StatusCode[] ConnectResults;
			}

			public struct DisconnectSecurityGroupsAsyncResult
			{
				public NormeTra.UaBase.StatusCode StatusCode;
				public NormeTra.UaBase.StatusCode[] DisconnectResults;
			}
		#endregion
    }
	#endif
	#endregion

	#region PubSubKeyServiceModel Class
	#if NET48 || NET6_0_OR_GREATER
	[NormeTra.UaBase.UaTypeDefinition(NodeId=15906u, NamespaceUri="http://opcfoundation.org/UA/")]
	public class PubSubKeyServiceModel : BaseObjectModel , IMethodDispatcher
	{
		public PubSubKeyServiceModel() 
		: 
			this((PubSubKeyServiceModel)null) 
		{
		}

        /// <summary>
        /// Initializes the instance with a template.
        /// </summary>
        /// <param name="template">The template to use.</param>
		public PubSubKeyServiceModel(PubSubKeyServiceModel template, NormeTra.UaBase.DummyArgument dummy = null) 
        : 
            base(template, (NormeTra.UaBase.DummyArgument)null) 
        {
            if ((template != null))
			{
				if ((template.KeyPushTargets != null))
				{
					KeyPushTargets = new PubSubKeyPushTargetFolderModel(template.KeyPushTargets);
				}
				if ((template.SecurityGroups != null))
				{
					SecurityGroups = new SecurityGroupFolderModel(template.SecurityGroups);
				}
            }
        }
		#region Public Properties
		[NormeTra.UaBase.UaInstanceDeclaration(NamespaceUri="http://opcfoundation.org/UA/")]
		public PubSubKeyPushTargetFolderModel KeyPushTargets
		{ 
			get;
			set;
		}

		[NormeTra.UaBase.UaInstanceDeclaration(NamespaceUri="http://opcfoundation.org/UA/")]
		public SecurityGroupFolderModel SecurityGroups
		{ 
			get;
			set;
		}
		#endregion

		#region Method Dispatchers
		
		        /// <summary>
        /// Gets the method dispatcher used to dispatch method calls.
        /// </summary>
        /// <param name="context">The context.</param>
        /// <param name="objectId">The NodeId of the object that is the target of the method call.</param>
        /// <param name="methodId">The NodeId of the method to dispatch.</param>
        /// <returns>The delegate used to dispatch the call.</returns>
        public virtual CallMethodEventHandler GetMethodDispatcher(RequestContext context, NormeTra.UaBase.NodeId objectId, NormeTra.UaBase.NodeId methodId)
        {
            return new CallMethodEventHandler(DispatchMethod);
        }
		
		        /// <summary>
        /// Gets the method dispatcher used to dispatch method calls asynchronously.
        /// </summary>
        /// <param name="context">The context.</param>
        /// <param name="objectId">The NodeId of the object that is the target of the method call.</param>
        /// <param name="methodId">The NodeId of the method to dispatch.</param>
        /// <returns>The delegate used to dispatch the call.</returns>
        public virtual CallAsyncMethodEventHandler GetAsyncMethodDispatcher(RequestContext context, NormeTra.UaBase.NodeId objectId, NormeTra.UaBase.NodeId methodId)
        {
            return new CallAsyncMethodEventHandler(DispatchMethodAsync);
        }
		
        /// <summary>
        /// Calls the method associated with the handle.
        /// </summary>
        /// <param name="context">The context for the request.</param>
        /// <param name="methodHandle">The the method handle.</param>
        /// <param name="inputArguments">The input arguments.</param>
        /// <param name="inputArgumentResults">The validation errors for the input arguments.</param>
        /// <param name="outputArguments">The output arguments.</param>
        /// <returns>Any error.</returns>
        public virtual NormeTra.UaBase.StatusCode DispatchMethod(
        	RequestContext context,
        	MethodHandle methodHandle,
        	IList<NormeTra.UaBase.Variant> inputArguments,
        	List<NormeTra.UaBase.StatusCode> inputArgumentResults,
        	List<NormeTra.UaBase.Variant> outputArguments)
        {
        	var methods = PubSubKeyServiceMethods;

            if (methods == null)
            {
				methods = this as IPubSubKeyServiceMethods;

                if (methods == null)
                {
                    return NormeTra.UaBase.StatusCodes.BadUserAccessDenied;
                }
            }

        	NormeTra.UaBase.StatusCode status;
			
			if (methodHandle.MethodDeclarationId == NormeTra.UaBase.MethodIds.PubSubKeyServiceType_GetSecurityGroup)
		    {
                status = methods.GetSecurityGroup(
				    context,
				    this,
				    inputArguments[0].IsNull ? null : inputArguments[0].ToString(),
				    out var v1);

			    if (status.IsGood())
			    {
			    	outputArguments[0] = new NormeTra.UaBase.Variant(v1);
			    }

			    return status;
		    }
			
			if (methodHandle.MethodDeclarationId == NormeTra.UaBase.MethodIds.PubSubKeyServiceType_GetSecurityKeys)
		    {
                status = methods.GetSecurityKeys(
				    context,
				    this,
				    inputArguments[0].IsNull ? null : inputArguments[0].ToString(),
				    inputArguments[1].ToUInt32(),
				    inputArguments[2].ToUInt32(),
				    out var v2,
				    out var v3,
				    out var v4,
				    out var v5,
				    out var v6);

			    if (status.IsGood())
			    {
			    	outputArguments[0] = new NormeTra.UaBase.Variant(v2);
			    	outputArguments[1] = new NormeTra.UaBase.Variant(v3);
			    	outputArguments[2] = new NormeTra.UaBase.Variant(v4);
			    	outputArguments[3] = new NormeTra.UaBase.Variant(v5);
			    	outputArguments[4] = new NormeTra.UaBase.Variant(v6);
			    }

			    return status;
		    }

        	return NormeTra.UaBase.StatusCodes.BadMethodInvalid;
        }
		#endregion
		
		#region Async Method Dispatchers
		
        
		public IPubSubKeyServiceMethods PubSubKeyServiceMethods { get; set; }
		
		public IPubSubKeyServiceAsyncMethods PubSubKeyServiceAsyncMethods { get; set; }

		/// <summary>
        /// Calls the method associated with the handle.
        /// </summary>
        /// <param name="context">The context for the request.</param>
        /// <param name="methodHandle">The the method handle.</param>
        /// <param name="inputArguments">The input arguments.</param>
        /// <returns>Any error.</returns>
        public async virtual System.Threading.Tasks.Task<NormeTra.UaBase.CallMethodResult> DispatchMethodAsync(
            RequestContext context,
            MethodHandle methodHandle,
            IList<NormeTra.UaBase.Variant> inputArguments)
        {
            var methods = PubSubKeyServiceAsyncMethods ?? this as IPubSubKeyServiceAsyncMethods;
            var inputArgumentResults = new NormeTra.UaBase.StatusCodeCollection();
            var outputArguments = new NormeTra.UaBase.VariantCollection();

            if (methods == null)
            {
                return new NormeTra.UaBase.CallMethodResult
                {
                    StatusCode = NormeTra.UaBase.StatusCodes.BadNotImplemented,
                    InputArgumentResults = inputArgumentResults,
                    OutputArguments = outputArguments
                };
            }

            NormeTra.UaBase.StatusCode status;

			if (methodHandle.MethodDeclarationId == NormeTra.UaBase.MethodIds.PubSubKeyServiceType_GetSecurityGroup)
			{
	            var result = await methods.GetSecurityGroupAsync(
	                context,
	                this,
                    inputArguments[0].IsNull ? null : inputArguments[0].ToString(),
					context.CancellationToken).ConfigureAwait(false);

                status = result.StatusCode;

				if (status.IsGood())
				{
	            	outputArguments.Add(new NormeTra.UaBase.Variant(result.SecurityGroupNodeId));
				}
            }
			else
			if (methodHandle.MethodDeclarationId == NormeTra.UaBase.MethodIds.PubSubKeyServiceType_GetSecurityKeys)
			{
	            var result = await methods.GetSecurityKeysAsync(
	                context,
	                this,
                    inputArguments[0].IsNull ? null : inputArguments[0].ToString(),
                    inputArguments[1].ToUInt32(),
                    inputArguments[2].ToUInt32(),
					context.CancellationToken).ConfigureAwait(false);

                status = result.StatusCode;

				if (status.IsGood())
				{
	            	outputArguments.Add(new NormeTra.UaBase.Variant(result.SecurityPolicyUri));
	            	outputArguments.Add(new NormeTra.UaBase.Variant(result.FirstTokenId));
	            	outputArguments.Add(new NormeTra.UaBase.Variant(result.Keys));
	            	outputArguments.Add(new NormeTra.UaBase.Variant(result.TimeToNextKey));
	            	outputArguments.Add(new NormeTra.UaBase.Variant(result.KeyLifetime));
				}
            }
			else
			{
                status =  NormeTra.UaBase.StatusCodes.BadMethodInvalid;
            }

            return new NormeTra.UaBase.CallMethodResult
            {
                StatusCode = status,
                InputArgumentResults = inputArgumentResults,
                OutputArguments = outputArguments
            };

        }
        
        	// Argument types used when returning async method calls.

			public struct GetSecurityGroupAsyncResult
			{
				public NormeTra.UaBase.StatusCode StatusCode;
				public NormeTra.UaBase.NodeId SecurityGroupNodeId;
			}

			public struct GetSecurityKeysAsyncResult
			{
				public NormeTra.UaBase.StatusCode StatusCode;
				public System.String SecurityPolicyUri;
				public System.UInt32 FirstTokenId;
				public System.Byte[][] Keys;
				public System.Double TimeToNextKey;
				public System.Double KeyLifetime;
			}
		#endregion
    }
	#endif
	#endregion

	#region QuantityModel Class
	#if NET48 || NET6_0_OR_GREATER
	[NormeTra.UaBase.UaTypeDefinition(NodeId=32475u, NamespaceUri="http://opcfoundation.org/UA/")]
	public class QuantityModel : BaseObjectModel 
	{
		private NormeTra.UaBase.AnnotationDataType[] m_Annotation;
		private System.String m_ConversionService;
		private NormeTra.UaBase.QuantityDimension m_Dimension;
		private NormeTra.UaBase.LocalizedText m_Symbol;

		public QuantityModel() 
		: 
			this((QuantityModel)null) 
		{
		}

        /// <summary>
        /// Initializes the instance with a template.
        /// </summary>
        /// <param name="template">The template to use.</param>
		public QuantityModel(QuantityModel template, NormeTra.UaBase.DummyArgument dummy = null) 
        : 
            base(template, (NormeTra.UaBase.DummyArgument)null) 
        {
            if ((template != null))
			{
				Annotation = (template.Annotation == null) ? null : template.Annotation.Clone() as NormeTra.UaBase.AnnotationDataType[];
				ConversionService = (template.ConversionService == null) ? null : template.ConversionService.Clone() as System.String;
				Dimension = ((object)template.Dimension == null) ? null : template.Dimension.Clone() as NormeTra.UaBase.QuantityDimension;
				ServerUnits = new BaseObjectModel(template.ServerUnits);
				Symbol = ((template.Symbol == null)) ? null : (template.Symbol.Clone() as NormeTra.UaBase.LocalizedText);
            }
			else
			{
				ServerUnits = new BaseObjectModel();
            }
        }
		#region Public Properties
		[NormeTra.UaBase.UaInstanceDeclaration(NamespaceUri="http://opcfoundation.org/UA/")]
		public NormeTra.UaBase.AnnotationDataType[] Annotation
		{
			get { return this.m_Annotation;}

			set { this.SetField(ref this.m_Annotation, value, "Annotation"); }

		}

		[NormeTra.UaBase.UaInstanceDeclaration(NamespaceUri="http://opcfoundation.org/UA/")]
		public System.String ConversionService
		{
			get { return this.m_ConversionService;}

			set { this.SetField(ref this.m_ConversionService, value, "ConversionService"); }

		}

		[NormeTra.UaBase.UaInstanceDeclaration(NamespaceUri="http://opcfoundation.org/UA/")]
		public NormeTra.UaBase.QuantityDimension Dimension
		{
			get { return this.m_Dimension;}

			set { this.SetField(ref this.m_Dimension, value, "Dimension"); }

		}

		[NormeTra.UaBase.UaInstanceDeclaration(NamespaceUri="http://opcfoundation.org/UA/")]
		public BaseObjectModel ServerUnits
		{ 
			get;
			set;
		}

		[NormeTra.UaBase.UaInstanceDeclaration(NamespaceUri="http://opcfoundation.org/UA/")]
		public NormeTra.UaBase.LocalizedText Symbol
		{
			get { return this.m_Symbol;}

			set { this.SetField(ref this.m_Symbol, value, "Symbol"); }

		}
		#endregion

	}
	#endif
	#endregion

	#region RoleSetModel Class
	#if NET48 || NET6_0_OR_GREATER
	[NormeTra.UaBase.UaTypeDefinition(NodeId=15607u, NamespaceUri="http://opcfoundation.org/UA/")]
	public class RoleSetModel : BaseObjectModel , IMethodDispatcher
	{
		public RoleSetModel() 
		: 
			this((RoleSetModel)null) 
		{
		}

        /// <summary>
        /// Initializes the instance with a template.
        /// </summary>
        /// <param name="template">The template to use.</param>
		public RoleSetModel(RoleSetModel template, NormeTra.UaBase.DummyArgument dummy = null) 
        : 
            base(template, (NormeTra.UaBase.DummyArgument)null) 
        {
        }

		#region Method Dispatchers
		
		        /// <summary>
        /// Gets the method dispatcher used to dispatch method calls.
        /// </summary>
        /// <param name="context">The context.</param>
        /// <param name="objectId">The NodeId of the object that is the target of the method call.</param>
        /// <param name="methodId">The NodeId of the method to dispatch.</param>
        /// <returns>The delegate used to dispatch the call.</returns>
        public virtual CallMethodEventHandler GetMethodDispatcher(RequestContext context, NormeTra.UaBase.NodeId objectId, NormeTra.UaBase.NodeId methodId)
        {
            return new CallMethodEventHandler(DispatchMethod);
        }
		
		        /// <summary>
        /// Gets the method dispatcher used to dispatch method calls asynchronously.
        /// </summary>
        /// <param name="context">The context.</param>
        /// <param name="objectId">The NodeId of the object that is the target of the method call.</param>
        /// <param name="methodId">The NodeId of the method to dispatch.</param>
        /// <returns>The delegate used to dispatch the call.</returns>
        public virtual CallAsyncMethodEventHandler GetAsyncMethodDispatcher(RequestContext context, NormeTra.UaBase.NodeId objectId, NormeTra.UaBase.NodeId methodId)
        {
            return new CallAsyncMethodEventHandler(DispatchMethodAsync);
        }
		
        /// <summary>
        /// Calls the method associated with the handle.
        /// </summary>
        /// <param name="context">The context for the request.</param>
        /// <param name="methodHandle">The the method handle.</param>
        /// <param name="inputArguments">The input arguments.</param>
        /// <param name="inputArgumentResults">The validation errors for the input arguments.</param>
        /// <param name="outputArguments">The output arguments.</param>
        /// <returns>Any error.</returns>
        public virtual NormeTra.UaBase.StatusCode DispatchMethod(
        	RequestContext context,
        	MethodHandle methodHandle,
        	IList<NormeTra.UaBase.Variant> inputArguments,
        	List<NormeTra.UaBase.StatusCode> inputArgumentResults,
        	List<NormeTra.UaBase.Variant> outputArguments)
        {
        	var methods = RoleSetMethods;

            if (methods == null)
            {
				methods = this as IRoleSetMethods;

                if (methods == null)
                {
                    return NormeTra.UaBase.StatusCodes.BadUserAccessDenied;
                }
            }

        	NormeTra.UaBase.StatusCode status;
			
			if (methodHandle.MethodDeclarationId == NormeTra.UaBase.MethodIds.RoleSetType_AddRole)
		    {
                status = methods.AddRole(
				    context,
				    this,
				    inputArguments[0].IsNull ? null : inputArguments[0].ToString(),
				    inputArguments[1].IsNull ? null : inputArguments[1].ToString(),
				    out var v1);

			    if (status.IsGood())
			    {
			    	outputArguments[0] = new NormeTra.UaBase.Variant(v1);
			    }

			    return status;
		    }
			
			if (methodHandle.MethodDeclarationId == NormeTra.UaBase.MethodIds.RoleSetType_RemoveRole)
		    {
                status = methods.RemoveRole(
				    context,
				    this,
				    inputArguments[0].ToNodeId());

			    return status;
		    }

        	return NormeTra.UaBase.StatusCodes.BadMethodInvalid;
        }
		#endregion
		
		#region Async Method Dispatchers
		
        
		public IRoleSetMethods RoleSetMethods { get; set; }
		
		public IRoleSetAsyncMethods RoleSetAsyncMethods { get; set; }

		/// <summary>
        /// Calls the method associated with the handle.
        /// </summary>
        /// <param name="context">The context for the request.</param>
        /// <param name="methodHandle">The the method handle.</param>
        /// <param name="inputArguments">The input arguments.</param>
        /// <returns>Any error.</returns>
        public async virtual System.Threading.Tasks.Task<NormeTra.UaBase.CallMethodResult> DispatchMethodAsync(
            RequestContext context,
            MethodHandle methodHandle,
            IList<NormeTra.UaBase.Variant> inputArguments)
        {
            var methods = RoleSetAsyncMethods ?? this as IRoleSetAsyncMethods;
            var inputArgumentResults = new NormeTra.UaBase.StatusCodeCollection();
            var outputArguments = new NormeTra.UaBase.VariantCollection();

            if (methods == null)
            {
                return new NormeTra.UaBase.CallMethodResult
                {
                    StatusCode = NormeTra.UaBase.StatusCodes.BadNotImplemented,
                    InputArgumentResults = inputArgumentResults,
                    OutputArguments = outputArguments
                };
            }

            NormeTra.UaBase.StatusCode status;

			if (methodHandle.MethodDeclarationId == NormeTra.UaBase.MethodIds.RoleSetType_AddRole)
			{
	            var result = await methods.AddRoleAsync(
	                context,
	                this,
                    inputArguments[0].IsNull ? null : inputArguments[0].ToString(),
                    inputArguments[1].IsNull ? null : inputArguments[1].ToString(),
					context.CancellationToken).ConfigureAwait(false);

                status = result.StatusCode;

				if (status.IsGood())
				{
	            	outputArguments.Add(new NormeTra.UaBase.Variant(result.RoleNodeId));
				}
            }
			else
			if (methodHandle.MethodDeclarationId == NormeTra.UaBase.MethodIds.RoleSetType_RemoveRole)
			{
	            status = await methods.RemoveRoleAsync(
	                context,
	                this,
                    inputArguments[0].ToNodeId(),
					context.CancellationToken).ConfigureAwait(false);

			}
			else
			{
                status =  NormeTra.UaBase.StatusCodes.BadMethodInvalid;
            }

            return new NormeTra.UaBase.CallMethodResult
            {
                StatusCode = status,
                InputArgumentResults = inputArgumentResults,
                OutputArguments = outputArguments
            };

        }
        
        	// Argument types used when returning async method calls.

			public struct AddRoleAsyncResult
			{
				public NormeTra.UaBase.StatusCode StatusCode;
				public NormeTra.UaBase.NodeId RoleNodeId;
			}
		#endregion
    }
	#endif
	#endregion

}
