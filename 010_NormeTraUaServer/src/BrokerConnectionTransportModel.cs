/*
 * Holds the broker connection transport settings, an authentication profile URI and a resource
 * URI, as a server-side model. The internal constructor and Update copy both strings in from a
 * BrokerConnectionTransportDataType. ToDataType copies them back out into a new one. The template
 * constructor copies them from another model. Every write, including those made while
 * constructing, goes through the property setters and so through SetField.
 */
using System.Collections;
using System.Collections.Generic;
using NormeTra.UaBase;

namespace NormeTra.UaServer
{
    /// <summary>
    /// Stores an instance of the BrokerConnectionTransportType ObjectType.
    /// </summary>
    [UaTypeDefinition(NodeId=15155, NamespaceUri="http://opcfoundation.org/UA/")]
    public class BrokerConnectionTransportModel : ConnectionTransportModel
    {
        #region Private Fields
        private string m_AuthenticationProfileUri;
        private string m_ResourceUri;
        #endregion
        
        #region Constructors
        /// <summary>
        /// Takes both values straight from configuration, which is dereferenced without a null
        /// check, so a null argument throws NullReferenceException.
        /// </summary>
        internal BrokerConnectionTransportModel(BrokerConnectionTransportDataType configuration)
        {
            this.AuthenticationProfileUri = configuration.AuthenticationProfileUri;
            this.ResourceUri = configuration.ResourceUri;
        }

        internal override StatusCode Update(ConnectionTransportDataType transportSettings)
        {
            // The type test also fails for null, so null or non-broker settings return
            // BadRequestNotAllowed and leave both properties unchanged.
            if (transportSettings is BrokerConnectionTransportDataType transportConfig)
            { 
                this.AuthenticationProfileUri = transportConfig.AuthenticationProfileUri;
                this.ResourceUri = transportConfig.ResourceUri;
                
                return StatusCodes.Good;
            }

            return StatusCodes.BadRequestNotAllowed;
        }

        internal override ConnectionTransportDataType ToDataType()
        {
            // Builds a new object on each call, so assigning properties on the result does not
            // alter this model.
            var dataType = new BrokerConnectionTransportDataType();
            
            dataType.AuthenticationProfileUri = this.AuthenticationProfileUri;
            dataType.ResourceUri = this.ResourceUri;

            return dataType;
        }

        /// <summary>
        /// Initializes the object with its default attribute values.
        /// </summary>
        public BrokerConnectionTransportModel() : this((BrokerConnectionTransportModel)null)
        {
        }

        /// <summary>
        /// Initializes the instance with a template.
        /// </summary>
        public BrokerConnectionTransportModel(BrokerConnectionTransportModel template, DummyArgument dummy = null) :
            base(template)
        {
            // A null template leaves both URIs at their default null; the null tests keep Clone
            // from being called on a null string.
            if (template!= null)
            {
                this.AuthenticationProfileUri = template.AuthenticationProfileUri == null ? null : template.AuthenticationProfileUri.Clone() as string;
                this.ResourceUri = template.ResourceUri == null ? null : template.ResourceUri.Clone() as string;
            }
        }
        #endregion
        
        #region Public Properties
        /// <summary>
        /// The authentication profile the Queue requires
        /// </summary>
        [UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
        public string AuthenticationProfileUri
        {
            get { return m_AuthenticationProfileUri; }
            
            // Writes go through SetField rather than straight to the field, including the writes
            // made by the constructors and Update.
            set 
            {
                SetField(ref m_AuthenticationProfileUri, value, nameof(AuthenticationProfileUri));
            }
        }

        /// <summary>
        /// The base part of the URI (without the Queuename). A queuename is provided by every DataSetReader
        /// </summary>
        [UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
        public string ResourceUri
        {
            get { return m_ResourceUri; }
            
            set 
            {
                SetField(ref m_ResourceUri, value, nameof(ResourceUri));
            }
        }
        #endregion
    }
}
