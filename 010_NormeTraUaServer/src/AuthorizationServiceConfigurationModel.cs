using System;
using System.Collections.Concurrent;
using NormeTra.UaBase;

namespace NormeTra.UaServer
{
	#region AuthorizationServiceConfigurationModel Class
	#if (!OPCUA_EXCLUDE_AuthorizationServiceConfigurationModel)
	/// <summary>
	/// Stores configuration settings for authorization services.
	/// </summary>
	[UaTypeDefinition(NodeId = 17852u, NamespaceUri = "http://opcfoundation.org/UA/")]
	public class AuthorizationServiceConfigurationModel : BaseObjectModel
	{
		#region Constructors
		/// <summary>
		/// Initializes the object
		/// </summary>
		public AuthorizationServiceConfigurationModel()
		:
			this(null)
		{
		}

		/// <summary>
		/// Initializes the object with a template
		/// </summary>
		public AuthorizationServiceConfigurationModel(AuthorizationServiceConfigurationModel template, DummyArgument dummy = null)
		:
			base(template)
		{
			if (template != null)
			{
				IssuerEndpointUrl = template.IssuerEndpointUrl == null?null:template.IssuerEndpointUrl.Clone() as System.String;
				ServiceCertificate = template.ServiceCertificate == null?null:template.ServiceCertificate.Clone() as System.Byte[];
				ServiceUri = template.ServiceUri == null?null:template.ServiceUri.Clone() as System.String;
			}
		}
		#endregion

		#region Public Properties
		/// <summary>
		/// Describes the Discovery Endpoint of the issuer for the authorization service.
		/// </summary>
		[UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
		public string IssuerEndpointUrl
		{
			get
			{
				return m_IssuerEndpointUrl;
			}

			set
			{
				SetField(ref m_IssuerEndpointUrl, value, "IssuerEndpointUrl");
			}
		}

		/// <summary>
		/// Certificate for the service.
		/// </summary>
		[UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
		public byte[] ServiceCertificate
		{
			get
			{
				return m_ServiceCertificate;
			}

			set
			{
				SetField(ref m_ServiceCertificate, value, "ServiceCertificate");
			}
		}

		/// <summary>
		/// Uri for the service.
		/// </summary>
		[UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
		public string ServiceUri
		{
			get
			{
				return m_ServiceUri;
			}

			set
			{
				SetField(ref m_ServiceUri, value, "ServiceUri");
			}
		}
		#endregion

		#region Private Fields
		private string m_IssuerEndpointUrl;
		private byte[] m_ServiceCertificate;
		private string m_ServiceUri;
		#endregion
	}
	#endif
	#endregion
}
