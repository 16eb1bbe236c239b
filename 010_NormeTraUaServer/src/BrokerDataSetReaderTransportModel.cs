/*
 * Holds the broker transport settings of a DataSetReader as a server-side model: authentication
 * profile URI, metadata queue name, queue name, requested delivery guarantee and resource URI. The
 * internal constructor and Update copy all five values in from a
 * BrokerDataSetReaderTransportDataType. ToDataType copies them back out into a new object. The
 * template constructor copies them from another model. All writes pass through the property
 * setters and so through SetField.
 */
using System.Collections;
using System.Collections.Generic;
using NormeTra.UaBase;

namespace NormeTra.UaServer
{
    /// <summary>
    /// Stores an instance of the BrokerDataSetReaderTransportType ObjectType.
    /// </summary>
    [UaTypeDefinition(NodeId=21142, NamespaceUri="http://opcfoundation.org/UA/")]
    public class BrokerDataSetReaderTransportModel : DataSetReaderTransportModel
    {
        #region Private Fields
        private string m_AuthenticationProfileUri;
        private string m_MetaDataQueueName;
        /// <summary>
        /// Kept apart from ResourceUri, which per its description is only the base part of the URI
        /// without the queue name.
        /// </summary>
        private string m_QueueName;
        /// <summary>
        /// A value type, so unlike the string settings it is never null and defaults to the enum's
        /// zero value.
        /// </summary>
        private BrokerTransportQualityOfService m_RequestedDeliveryGuarantee;
        private string m_ResourceUri;
        #endregion
        
        #region Constructors
        /// <summary>
        /// configuration is dereferenced without a null check, so a null argument throws
        /// NullReferenceException before any property is set.
        /// </summary>
        internal BrokerDataSetReaderTransportModel(BrokerDataSetReaderTransportDataType configuration)
        {
            this.AuthenticationProfileUri = configuration.AuthenticationProfileUri;
            this.MetaDataQueueName = configuration.MetaDataQueueName;
            this.QueueName = configuration.QueueName;
            this.RequestedDeliveryGuarantee = configuration.RequestedDeliveryGuarantee;
            this.ResourceUri = configuration.ResourceUri;
        }

        internal override StatusCode Update(DataSetReaderTransportDataType transportSettings)
        {
            // Null settings and settings of any other transport kind fail this type test; they
            // return BadRequestNotAllowed and leave all five values unchanged.
            if (transportSettings is BrokerDataSetReaderTransportDataType transportConfig)
            { 
                // On a match every property is overwritten, so a null string in transportConfig
                // clears the matching setting here.
                this.AuthenticationProfileUri = transportConfig.AuthenticationProfileUri;
                this.MetaDataQueueName = transportConfig.MetaDataQueueName;
                this.QueueName = transportConfig.QueueName;
                this.RequestedDeliveryGuarantee = transportConfig.RequestedDeliveryGuarantee;
                this.ResourceUri = transportConfig.ResourceUri;
                
                return StatusCodes.Good;
            }

            return StatusCodes.BadRequestNotAllowed;
        }

        internal override DataSetReaderTransportDataType ToDataType()
        {
            // A fresh object on each call; setting its properties does not write back into this
            // model.
            var dataType = new BrokerDataSetReaderTransportDataType();
            
            dataType.AuthenticationProfileUri = this.AuthenticationProfileUri;
            dataType.MetaDataQueueName = this.MetaDataQueueName;
            dataType.QueueName = this.QueueName;
            dataType.RequestedDeliveryGuarantee = this.RequestedDeliveryGuarantee;
            dataType.ResourceUri = this.ResourceUri;

            return dataType;
        }

        /// <summary>
        /// Initializes the object with its default attribute values.
        /// </summary>
        public BrokerDataSetReaderTransportModel() : this((BrokerDataSetReaderTransportModel)null)
        {
        }

        /// <summary>
        /// Initializes the instance with a template.
        /// </summary>
        public BrokerDataSetReaderTransportModel(BrokerDataSetReaderTransportModel template, DummyArgument dummy = null) :
            base(template)
        {
            // With a null template all five values keep their defaults: null strings and the zero
            // value of the delivery guarantee.
            if (template!= null)
            {
                // The null tests stop Clone from being called on a null string; non-null strings
                // are passed through Clone and cast back to string.
                this.AuthenticationProfileUri = template.AuthenticationProfileUri == null ? null : template.AuthenticationProfileUri.Clone() as string;
                this.MetaDataQueueName = template.MetaDataQueueName == null ? null : template.MetaDataQueueName.Clone() as string;
                this.QueueName = template.QueueName == null ? null : template.QueueName.Clone() as string;
                // Assigned directly because the enum is copied by value and needs neither a null
                // test nor Clone.
                this.RequestedDeliveryGuarantee = template.RequestedDeliveryGuarantee;
                this.ResourceUri = template.ResourceUri == null ? null : template.ResourceUri.Clone() as string;
            }
        }
        #endregion
        
        #region Public Properties
        /// <summary>
        /// The authentication profile the Queue requires.
        /// </summary>
        [UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
        public string AuthenticationProfileUri
        {
            get { return m_AuthenticationProfileUri; }
            
            // Like the other setters, it hands the write to SetField instead of assigning the
            // field itself.
            set 
            {
                SetField(ref m_AuthenticationProfileUri, value, nameof(AuthenticationProfileUri));
            }
        }

        /// <summary>
        /// The Queue name of the MetaDataQueue.
        /// </summary>
        [UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
        public string MetaDataQueueName
        {
            get { return m_MetaDataQueueName; }
            
            set 
            {
                SetField(ref m_MetaDataQueueName, value, nameof(MetaDataQueueName));
            }
        }

        /// <summary>
        /// The Queue name of the Queue.
        /// </summary>
        [UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
        public string QueueName
        {
            get { return m_QueueName; }
            
            set 
            {
                SetField(ref m_QueueName, value, nameof(QueueName));
            }
        }

        /// <summary>
        /// The requested Quality of Service for the DataSetMetaData.
        /// </summary>
        [UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
        public BrokerTransportQualityOfService RequestedDeliveryGuarantee
        {
            get { return m_RequestedDeliveryGuarantee; }
            
            set 
            {
                // SetField is called with the enum value, the same helper used for the string
                // settings.
                SetField(ref m_RequestedDeliveryGuarantee, value, nameof(RequestedDeliveryGuarantee));
            }
        }

        /// <summary>
        /// The base part of the URI (without the Queuename). A queuename is provided by every DataSetReader.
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
