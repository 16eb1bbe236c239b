#region Using Directives
using System;
using System.Xml.Serialization;
using System.Collections.Generic;
using NormeTra.UaBase;
using NormeTra.UaServer;
#endregion Using Directives

namespace NormeTra.UaServer
{
    /// <summary>
    /// The capabilities supported by the server.
    /// </summary>
    [UaTypeDefinition(NodeId = 2013, NamespaceUri = "http://opcfoundation.org/UA/")]
    public class ServerCapabilitiesModel : BaseObjectModel
    {
        #region Constructors
        /// <summary cref="BaseModel()" />
        public ServerCapabilitiesModel() : this(null)
        {
        }

        /// <summary cref="BaseObjectModel(BaseObjectModel, DummyArgument)" />
        public ServerCapabilitiesModel(ServerCapabilitiesModel template, DummyArgument dummy = null) : base(template)
        {
           // A null template gives a fresh model whose two folders are always non-null, empty
           // ones; all other members keep their defaults.
           if (template == null)
            {
                AggregateFunctions = new FolderModel();
                ModellingRules = new FolderModel();
                return;
            }

            // Folders are rebuilt from the template's folders, so the copy does not share a folder
            // object with the template.
            AggregateFunctions = new FolderModel(template.AggregateFunctions);
            // The array is cloned so that replacing elements in the copy leaves the template's
            // array untouched; the clone is shallow, so the QualifiedName elements themselves are
            // shared.
            if (template.ConformanceUnits != null)
            {
                ConformanceUnits = template.ConformanceUnits.Clone() as global::NormeTra.UaBase.QualifiedName[];
            }
            // A null array stays null instead of becoming empty, so "not advertised" and
            // "advertised as empty" remain distinct after copying.
            LocaleIdArray = (template.LocaleIdArray == null) ? null : template.LocaleIdArray.Clone() as string[];
            if (template.MaxArrayLength != null)
            {
                // Nullable limits are copied only when the template has a value; a null in the
                // template leaves the new model's field at its default of null, so skipping the
                // assignment does not change the result.
                MaxArrayLength = template.MaxArrayLength;
            }

            // The continuation point counts are plain ushort values and are always copied,
            // including 0, which by the property's rule means the service is not supported.
            MaxBrowseContinuationPoints = template.MaxBrowseContinuationPoints;
            if (template.MaxByteStringLength != null)
            {
                MaxByteStringLength = template.MaxByteStringLength;
            }
            MaxHistoryContinuationPoints = template.MaxHistoryContinuationPoints;
            if (template.MaxMonitoredItems != null)
            {
                MaxMonitoredItems = template.MaxMonitoredItems;
            }

            if (template.MaxMonitoredItemsPerSubscription != null)
            {
                MaxMonitoredItemsPerSubscription = template.MaxMonitoredItemsPerSubscription;
            }

            if (template.MaxMonitoredItemsQueueSize != null)
            {
                MaxMonitoredItemsQueueSize = template.MaxMonitoredItemsQueueSize;
            }

            MaxQueryContinuationPoints = template.MaxQueryContinuationPoints;
            if (template.MaxSelectClauseParameters != null)
            {
                MaxSelectClauseParameters = template.MaxSelectClauseParameters;
            }

            if (template.MaxSessions != null)
            {
                MaxSessions = template.MaxSessions;
            }

            if (template.MaxStringLength != null)
            {
                MaxStringLength = template.MaxStringLength;
            }

            if (template.MaxSubscriptions != null)
            {
                MaxSubscriptions = template.MaxSubscriptions;
            }
            if (template.MaxSubscriptionsPerSession != null)
            {
                MaxSubscriptionsPerSession = template.MaxSubscriptionsPerSession;
            }

            if (template.MaxWhereClauseParameters != null)
            {
                MaxWhereClauseParameters = template.MaxWhereClauseParameters;
            }
            // Always copied, even when 0, because a double has no null state here.
            MinSupportedSampleRate = template.MinSupportedSampleRate;
            ModellingRules = new FolderModel(template.ModellingRules);
            // Sub-models are deep-copied through their template constructors only when present; a
            // null in the template stays null.
            if (template.OperationLimits != null)
            {
                OperationLimits = new OperationLimitsModel(template.OperationLimits);
            }

            if (template.RoleSet != null)
            {
                RoleSet = new RoleSetModel(template.RoleSet);
            }

            // Each string array is cloned separately, so the copy and the template can be changed
            // independently at array level.
            ServerProfileArray = (template.ServerProfileArray == null) ? null : template.ServerProfileArray.Clone() as string[];
            // Cloning is shallow: the SignedSoftwareCertificate elements are shared between the
            // template and the copy.
            SoftwareCertificates = (template.SoftwareCertificates == null) ? null : template.SoftwareCertificates.Clone() as global::NormeTra.UaBase.SignedSoftwareCertificate[];
        }
        #endregion Constructors

        #region Public Properties

        /// <summary>
        /// A list of aggregate functions supported by the UA server.
        /// </summary>
        [UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
        public FolderModel AggregateFunctions { get; set; }

        /// <summary>
        /// Every value-backed property goes through SetField with its own name, so anything that
        /// watches changes sees the property name; keep that string in step when renaming a
        /// property.
        /// </summary>
        private global::NormeTra.UaBase.QualifiedName[] m_ConformanceUnits;

        /// <summary>
        /// List of all profiles and ConformanceUnits for which the UA Server has passed the
        /// corresponding CTT tests.
        /// </summary>
        [UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
        public global::NormeTra.UaBase.QualifiedName[] ConformanceUnits
        {
            get
            {
                return m_ConformanceUnits;
            }

            set
            {
                SetField(ref m_ConformanceUnits, value, "ConformanceUnits");
            }
        }

        private string[] m_LocaleIdArray;

        /// <summary>
        /// The locales supported by the UA server.
        /// </summary>
        [UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
        public string[] LocaleIdArray
        {
            get
            {
                return m_LocaleIdArray;
            }

            set
            {
                SetField(ref m_LocaleIdArray, value, "LocaleIdArray");
            }
        }

        /// <summary>
        /// Null means the limit is not given, which is not the same as 0 in those limits where 0
        /// means "not supported".
        /// </summary>
        private Nullable<uint> m_MaxArrayLength;

        /// <summary>
        /// Maximum supported length of a one-dimensional array or in case of a multi-dimensional array
        /// maximum supported length of the entire (with all dimensions) multi-dimensional array
        /// by the UA server in a single request. This value applies to all results like e.g. browse,
        /// read,… and utility services like the monitored item subsystem.
        /// </summary>
        [UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
        public Nullable<uint> MaxArrayLength
        {
            get
            {
                return m_MaxArrayLength;
            }

            set
            {
                SetField(ref m_MaxArrayLength, value, "MaxArrayLength");
            }
        }

        /// <summary>
        /// Unlike the uint limits this is not nullable, so a new model advertises 0, meaning no
        /// browse continuation points, until a value is set.
        /// </summary>
        private ushort m_MaxBrowseContinuationPoints;

        /// <summary>
        /// Maximum number of continuation points per session for Browse and BrowseNext. 0 if browse
        /// requests are not supported by the UA server at all.
        /// </summary>
        [UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
        public ushort MaxBrowseContinuationPoints
        {
            get
            {
                return m_MaxBrowseContinuationPoints;
            }

            set
            {
                SetField(ref m_MaxBrowseContinuationPoints, value, "MaxBrowseContinuationPoints");
            }
        }

        /// <summary>
        /// Per the remarks, a value set here must be at least 131072 if Read or Write are
        /// supported; the setter does not check this.
        /// </summary>
        private Nullable<uint> m_MaxByteStringLength;

        /// <summary>
        /// Maximum supported length of a ByteString by the UA server. This value applies to all
        /// results like e.g. browse, read,… and utility services like the monitored item subsystem.
        /// </summary>
        /// <remarks>
        /// Shall not be less than 131072 bytes if Read or Write are supported by the UA server.
        /// </remarks>
        [UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
        public Nullable<uint> MaxByteStringLength
        {
            get
            {
                return m_MaxByteStringLength;
            }

            set
            {
                SetField(ref m_MaxByteStringLength, value, "MaxByteStringLength");
            }
        }

        private ushort m_MaxHistoryContinuationPoints;

        /// <summary>
        /// Maximum number of continuation points per session for the history read operations.
        /// 0 if history read requests are not supported by the UA server at all.
        /// </summary>
        [UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
        public ushort MaxHistoryContinuationPoints
        {
            get
            {
                return m_MaxHistoryContinuationPoints;
            }

            set
            {
                SetField(ref m_MaxHistoryContinuationPoints, value, "MaxHistoryContinuationPoints");
            }
        }

        private Nullable<uint> m_MaxMonitoredItems;

        /// <summary>
        /// Shall be less than or equal to the maximum number of monitored items of the data
        /// model subsystem of the UA server.
        /// </summary>
        /// <remarks>
        /// This does not support the throttling of the server. E.g. if the server has a maximum
        /// sampling interval of 100ms (i.e. it does not support faster sampling intervals) and
        /// a client creates 5,000 monitored items each sampling at 10ms, then the client has
        /// created 5,000 monitored items, even though the server is enforcing a minimum
        /// sampling interval of 100ms for these monitored items. The client can also request
        /// exactly the same 5,000 monitored items to be sampled at their current rate (100ms).
        /// This would result in an additional 5,000 monitored items being created.
        /// </remarks>
        [UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
        public Nullable<uint> MaxMonitoredItems
        {
            get
            {
                return m_MaxMonitoredItems;
            }

            set
            {
                SetField(ref m_MaxMonitoredItems, value, "MaxMonitoredItems");
            }
        }

        private Nullable<uint> m_MaxMonitoredItemsPerSubscription;

        /// <summary>
        /// Shall be less than or equal to the maximum monitored items per subscription of the data
        /// model subsystem of the UA server.
        /// </summary>
        [UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
        public Nullable<uint> MaxMonitoredItemsPerSubscription
        {
            get
            {
                return m_MaxMonitoredItemsPerSubscription;
            }

            set
            {
                SetField(ref m_MaxMonitoredItemsPerSubscription, value, "MaxMonitoredItemsPerSubscription");
            }
        }

        private Nullable<uint> m_MaxMonitoredItemsQueueSize;

        /// <summary>
        /// Shall be identical to the maximum queue size of the data model subsystem of the UA server.
        /// </summary>
        [UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
        public Nullable<uint> MaxMonitoredItemsQueueSize
        {
            get
            {
                return m_MaxMonitoredItemsQueueSize;
            }

            set
            {
                SetField(ref m_MaxMonitoredItemsQueueSize, value, "MaxMonitoredItemsQueueSize");
            }
        }

        private ushort m_MaxQueryContinuationPoints;

        /// <summary>
        /// Maximum number of continuation points per session for the QueryFirst/QueryNext
        /// operations. 0 if query is not supported by the UA server at all.
        /// </summary>
        [UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
        public ushort MaxQueryContinuationPoints
        {
            get
            {
                return m_MaxQueryContinuationPoints;
            }

            set
            {
                SetField(ref m_MaxQueryContinuationPoints, value, "MaxQueryContinuationPoints");
            }
        }

        private Nullable<uint> m_MaxSelectClauseParameters;

        /// <summary>
        /// Maximum number of elements in a select clause. 0 if query is not supported by the UA
        /// server at all.
        /// </summary>
        [UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
        public Nullable<uint> MaxSelectClauseParameters
        {
            get
            {
                return m_MaxSelectClauseParameters;
            }

            set
            {
                SetField(ref m_MaxSelectClauseParameters, value, "MaxSelectClauseParameters");
            }
        }

        private Nullable<uint> m_MaxSessions;

        /// <summary>
        /// Shall be less than or equal to the maximum number of sessions that the UA server
        /// can support. Note that maximum is probably dynamic and may depend on the resources
        /// available.
        /// </summary>
        [UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
        public Nullable<uint> MaxSessions
        {
            get
            {
                return m_MaxSessions;
            }

            set
            {
                SetField(ref m_MaxSessions, value, "MaxSessions");
            }
        }

        /// <summary>
        /// Per the remarks, a value set here must be at least 65535; the setter does not check
        /// this.
        /// </summary>
        private Nullable<uint> m_MaxStringLength;

        /// <summary>
        /// Maximum supported length of the String value by the UA server. This value applies to all
        /// results like e.g. browse, read,… and utility services like the monitored item subsystem.
        /// </summary>
        /// <remarks>
        /// Shall not be less than 65535 characters.
        /// </remarks>
        [UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
        public Nullable<uint> MaxStringLength
        {
            get
            {
                return m_MaxStringLength;
            }

            set
            {
                SetField(ref m_MaxStringLength, value, "MaxStringLength");
            }
        }

        private Nullable<uint> m_MaxSubscriptions;

        /// <summary>
        /// Shall be less than or equal to the maximum number of subscriptions of the data
        /// model subsystem of the UA server.
        /// </summary>
        [UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
        public Nullable<uint> MaxSubscriptions
        {
            get
            {
                return m_MaxSubscriptions;
            }

            set
            {
                SetField(ref m_MaxSubscriptions, value, "MaxSubscriptions");
            }
        }

        private Nullable<uint> m_MaxSubscriptionsPerSession;

        /// <summary>
        /// Shall be less than or equal to the maximum number of subscriptions of the data
        /// model subsystem of a session of the UA server.
        /// </summary>
        [UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
        public Nullable<uint> MaxSubscriptionsPerSession
        {
            get
            {
                return m_MaxSubscriptionsPerSession;
            }

            set
            {
                SetField(ref m_MaxSubscriptionsPerSession, value, "MaxSubscriptionsPerSession");
            }
        }

        private Nullable<uint> m_MaxWhereClauseParameters;

        /// <summary>
        /// Maximum number of elements in a where clause. 0 if query is not supported by the UA
        /// server at all.
        /// </summary>
        [UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
        public Nullable<uint> MaxWhereClauseParameters
        {
            get
            {
                return m_MaxWhereClauseParameters;
            }

            set
            {
                SetField(ref m_MaxWhereClauseParameters, value, "MaxWhereClauseParameters");
            }
        }

        /// <summary>
        /// The value starts at 0 until set; this is a sampling interval, not a frequency, despite
        /// the name.
        /// </summary>
        private double m_MinSupportedSampleRate;

        /// <summary>
        /// Shall be identical to the guaranteed minimum sampling interval supported by the UA server.
        /// </summary>
        [UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
        public double MinSupportedSampleRate
        {
            get
            {
                return m_MinSupportedSampleRate;
            }

            set
            {
                SetField(ref m_MinSupportedSampleRate, value, "MinSupportedSampleRate");
            }
        }

        /// <summary>
        /// A list of modelling rules supported by the UA server.
        /// </summary>
        [UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
        public FolderModel ModellingRules { get; set; }

        /// <summary>
        /// The maximum number of operations that the UA server can support.
        /// </summary>
        [UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
        public OperationLimitsModel OperationLimits { get; set; }

        /// <summary>
        /// Containing the exposed role set definition.
        /// </summary>
        [UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
        public RoleSetModel RoleSet { get; set; }

        private string[] m_ServerProfileArray;

        /// <summary>
        /// List of supported profile URIs.
        /// </summary>
        [UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
        public string[] ServerProfileArray
        {
            get
            {
                return m_ServerProfileArray;
            }

            set
            {
                SetField(ref m_ServerProfileArray, value, "ServerProfileArray");
            }
        }

        private global::NormeTra.UaBase.SignedSoftwareCertificate[] m_SoftwareCertificates;

        /// <summary>
        /// Provides a list of software certificates which are owned by the Server. This list does not
        /// include certificates for vendor-specific software components which may be used by the
        /// Server.
        /// </summary>
        [UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
        public global::NormeTra.UaBase.SignedSoftwareCertificate[] SoftwareCertificates
        {
            get
            {
                return m_SoftwareCertificates;
            }

            set
            {
                SetField(ref m_SoftwareCertificates, value, "SoftwareCertificates");
            }
        }
        #endregion Public Properties
    }
}
