/*
 * Exposes server diagnostics whose values are built at read time rather than kept in fields.
 * GetModelHandle asks ModelMapper for this instance's mappings and attaches a getter delegate to
 * four browse paths: session diagnostics, session security diagnostics, subscription diagnostics
 * and the summary. The session and subscription getters walk the server's SessionManager and
 * SubscriptionManager. They lock each item's DiagnosticsLock while converting it, and wrap the
 * list in a DataValue with current UTC timestamps. Those getters reach the server through
 * m_server, which only the ServerManager constructor sets. Instances built from the parameterless
 * or template constructors cannot serve them.
 */
using System;
using NormeTra.UaBase;

namespace NormeTra.UaServer
{
    /// <summary>
    /// Stores an instance of the ServerDiagnosticsType.
    /// </summary>
    [UaTypeDefinition(NamespaceUri = "http://opcfoundation.org/UA/", NodeId = 2020u)]
    public class ServerDiagnosticsModel : BaseObjectModel
    {
        #region Private Fields
        /// <summary>
        /// Readonly and assigned only in the ServerManager constructor; the session and
        /// subscription getters dereference it to reach the managers.
        /// </summary>
        private readonly ServerManager m_server;
        /// <summary>
        /// Backing fields for the properties below, written through the base class SetField rather
        /// than assigned directly.
        /// </summary>
        private bool m_EnabledFlag;
        private SamplingIntervalDiagnosticsDataType[] m_SamplingIntervalDiagnosticsArray;
        private SubscriptionDiagnosticsDataType[] m_SubscriptionDiagnosticsArray;
        #endregion

        #region Public Members

        /// <summary>
        /// Called after the instance is created.
        /// </summary>
        /// <param name="server">The server.</param>
        public ServerDiagnosticsModel(ServerManager server)
            : this()
        {
            // this() runs first and creates fresh summary children through the template-null path,
            // so the server is stored on an already initialised instance.
            m_server = server;
        }

        /// <summary>
        /// Returns the model handle associated for the source.
        /// </summary>
        /// <param name="namespaceUris">The namespace table.</param>
        /// <param name="instance">The instance.</param>
        /// <returns>The model handle.</returns>
        public override ModelHandle GetModelHandle(StringTable namespaceUris, object instance)
        {
            // Only this exact object is mapped. Any other instance, even another
            // ServerDiagnosticsModel, gets null, so the getters always read this object's state
            // and this object's server.
            if (!ReferenceEquals(instance, this))
            {
                return null;
            }

            // A null handle or one without mappings is returned as is, with no getters attached.
            ModelHandle modelHandle = ModelMapper.GetModelHandle(namespaceUris, instance);

            if (modelHandle != null && modelHandle.Mappings.Count > 0)
            {
                foreach (ModelMapping mapping in modelHandle.Mappings)
                {
                    // Two-name paths are matched only on their second name, so any parent name
                    // followed by this name gets the getter. Each assignment replaces MappingData
                    // with a one-handler array, and the four names differ, so at most one matches
                    // a given mapping.
                    if (mapping.BrowsePath.Length == 2 && mapping.BrowsePath[1] == (QualifiedName)"SessionDiagnosticsArray") mapping.MappingData = new ModelMappingGetValueHandler[] { GetSessionDiagnosticsArray };
                    if (mapping.BrowsePath.Length == 2 && mapping.BrowsePath[1] == (QualifiedName)"SessionSecurityDiagnosticsArray") mapping.MappingData = new ModelMappingGetValueHandler[] { GetSessionSecurityDiagnosticsArray };
                    // One-name paths are members directly under this object.
                    if (mapping.BrowsePath.Length == 1 && mapping.BrowsePath[0] == (QualifiedName)"SubscriptionDiagnosticsArray") mapping.MappingData = new ModelMappingGetValueHandler[] { GetSubscriptionDiagnosticsArray };
                    if (mapping.BrowsePath.Length == 1 && mapping.BrowsePath[0] == (QualifiedName)"ServerDiagnosticsSummary") mapping.MappingData = new ModelMappingGetValueHandler[] { GetServerDiagnosticsSummary };
                }
            }

            return modelHandle;
        }

        /// <summary>
        /// Converts the cumulated session information of the server into a ServerDiagnosticsSummaryDataType.
        /// </summary>
        /// <param name="diagnostics">The diagnostics object of the model.</param>
        /// <returns>The summary data type.</returns> 
        public static ServerDiagnosticsSummaryDataType GetServerDiagnosticsSummary(ServerDiagnosticsSummaryModel diagnostics)
        {
            // A null model still yields a new summary object, left with whatever defaults its type
            // gives, instead of null.
            ServerDiagnosticsSummaryDataType serverDiagnosticsSummary = new ServerDiagnosticsSummaryDataType();

            if (diagnostics != null)
            {
                // The twelve counters are copied one by one into a separate data type object, so
                // the returned value does not refer back to the model.
                serverDiagnosticsSummary.CumulatedSessionCount = diagnostics.CumulatedSessionCount;
                serverDiagnosticsSummary.CumulatedSubscriptionCount = diagnostics.CumulatedSubscriptionCount;
                serverDiagnosticsSummary.CurrentSessionCount = diagnostics.CurrentSessionCount;
                serverDiagnosticsSummary.CurrentSubscriptionCount = diagnostics.CurrentSubscriptionCount;
                serverDiagnosticsSummary.PublishingIntervalCount = diagnostics.PublishingIntervalCount;
                serverDiagnosticsSummary.RejectedRequestsCount = diagnostics.RejectedRequestsCount;
                serverDiagnosticsSummary.RejectedSessionCount = diagnostics.RejectedSessionCount;
                serverDiagnosticsSummary.SecurityRejectedRequestsCount = diagnostics.SecurityRejectedRequestsCount;
                serverDiagnosticsSummary.SecurityRejectedSessionCount = diagnostics.SecurityRejectedSessionCount;
                serverDiagnosticsSummary.ServerViewCount = diagnostics.ServerViewCount;
                serverDiagnosticsSummary.SessionAbortCount = diagnostics.SessionAbortCount;
                serverDiagnosticsSummary.SessionTimeoutCount = diagnostics.SessionTimeoutCount;
            }

            return serverDiagnosticsSummary;
        }
        #endregion

        #region Private Methods

        /// <summary>
        /// Returns a WrappedValue for the cumulated session information for the server.
        /// </summary>
        private DataValue GetServerDiagnosticsSummary(IMapperContext context)
        {
            // The summary counters are read while holding this instance's monitor, so code that
            // locks the same object cannot interleave with the copy.
            lock (this)
            {
                // Source and server timestamps come from two separate DateTime.UtcNow reads and
                // may differ by a few ticks.
                return new DataValue
                {
                    WrappedValue = new Variant(new ExtensionObject(GetServerDiagnosticsSummary(ServerDiagnosticsSummary))),
                    SourceTimestamp = DateTime.UtcNow,
                    ServerTimestamp = DateTime.UtcNow
                };
            }
        }

        /// <summary>
        /// Returns a WrappedValue for the session diagnostics array.
        /// </summary>
        private DataValue GetSessionDiagnosticsArray(IMapperContext context)
        {
            // With no sessions the loop adds nothing, and the value is an empty ExtensionObject
            // array, not null.
            var diagnosticsArray = new System.Collections.Generic.List<ExtensionObject>();

            // The mapper context is passed on with an as cast, so a context that is not a
            // RequestContext reaches GetSessions as null.
            foreach (Session session in m_server.SessionManager.GetSessions(context as RequestContext))
            {
                // The lock is taken per session and only around converting that session's
                // diagnostics, never across the whole loop, so sessions are snapshotted one at a
                // time.
                lock (session.DiagnosticsLock)
                {
                    diagnosticsArray.Add(new ExtensionObject(SessionDiagnosticsObjectModel.GetSessionDiagnostics(session.SessionDiagnostics.SessionDiagnostics)));
                }
            }

            return new DataValue
            {
                WrappedValue = new Variant(diagnosticsArray.ToArray(), TypeInfo.Arrays.ExtensionObject),
                SourceTimestamp = DateTime.UtcNow,
                ServerTimestamp = DateTime.UtcNow
            };
        }

        /// <summary>
        /// Returns a WrappedValue for the session diagnostics security array.
        /// </summary>
        private DataValue GetSessionSecurityDiagnosticsArray(IMapperContext context)
        {
            var diagnosticsArray = new System.Collections.Generic.List<ExtensionObject>();

            foreach (Session session in m_server.SessionManager.GetSessions(context as RequestContext))
            {
                lock (session.DiagnosticsLock)
                {
                    // Same loop as the session diagnostics getter, but it converts the security
                    // part of each session's diagnostics.
                    diagnosticsArray.Add(new ExtensionObject(SessionDiagnosticsObjectModel.GetSessionSecurityDiagnostics(session.SessionDiagnostics.SessionSecurityDiagnostics)));
                }
            }

            return new DataValue
            {
                WrappedValue = new Variant(diagnosticsArray.ToArray(), TypeInfo.Arrays.ExtensionObject),
                SourceTimestamp = DateTime.UtcNow,
                ServerTimestamp = DateTime.UtcNow
            };
        }

        /// <summary>
        /// Returns a WrappedValue for the subscription diagnostics array.
        /// </summary>
        private DataValue GetSubscriptionDiagnosticsArray(IMapperContext context)
        {
            var diagnosticsArray = new System.Collections.Generic.List<ExtensionObject>();
            // The context is not used here; GetSubscriptions is always called with a null session
            // id.
            NodeId sessionId = null;

            foreach (Subscription subscription in m_server.SubscriptionManager.GetSubscriptions(sessionId))
            {
                // Like the session getters, the lock covers one subscription's conversion at a
                // time.
                lock (subscription.DiagnosticsLock)
                {
                    diagnosticsArray.Add(new ExtensionObject(SubscriptionDiagnosticsModel.GetSubscriptionDiagnostics(subscription.Diagnostics)));
                }
            }

            return new DataValue
            {
                WrappedValue = new Variant(diagnosticsArray.ToArray(), TypeInfo.Arrays.ExtensionObject),
                SourceTimestamp = DateTime.UtcNow,
                ServerTimestamp = DateTime.UtcNow
            };
        }
        #endregion

        #region Constructors

        /// <summary>
        /// Initializes a new instance with default children.
        /// </summary>
        public ServerDiagnosticsModel()
            : this((ServerDiagnosticsModel)null, null)
        {
        }

        /// <summary>
        /// Initializes a new instance as a copy of the template.
        /// </summary>
        /// <param name="template">The template to copy.</param>
        /// <param name="dummy">Not used.</param>
        public ServerDiagnosticsModel(ServerDiagnosticsModel template, DummyArgument dummy = null)
            : base(template, null)
        {
            // Without a template, only the two summary children are created. EnabledFlag stays
            // false and both arrays stay null.
            if (template == null)
            {
                ServerDiagnosticsSummary = new ServerDiagnosticsSummaryModel();
                SessionsDiagnosticsSummary = new SessionsDiagnosticsSummaryModel();
                return;
            }

            EnabledFlag = template.EnabledFlag;

            // Array.Clone is shallow: the new array is separate, but its elements are the same
            // objects as in the template.
            if (template.SamplingIntervalDiagnosticsArray != null)
            {
                SamplingIntervalDiagnosticsArray = template.SamplingIntervalDiagnosticsArray.Clone() as SamplingIntervalDiagnosticsDataType[];
            }

            // Children are copied through their own template constructors, so the copy gets new
            // child models rather than shared ones.
            ServerDiagnosticsSummary = new ServerDiagnosticsSummaryModel(template.ServerDiagnosticsSummary, null);
            SessionsDiagnosticsSummary = new SessionsDiagnosticsSummaryModel(template.SessionsDiagnosticsSummary, null);
            // The same shallow-clone rule applies: a null array stays null, otherwise a new array
            // holds the template's elements.
            SubscriptionDiagnosticsArray = template.SubscriptionDiagnosticsArray == null ? null : template.SubscriptionDiagnosticsArray.Clone() as SubscriptionDiagnosticsDataType[];
        }
        #endregion

        #region Properties

        /// <summary>
        /// The EnabledFlag.
        /// </summary>
        [UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
        public bool EnabledFlag
        {
            get { return m_EnabledFlag; }
            // Unlike the two summary children, which are plain auto-properties, value members go
            // through SetField with their property name.
            set { SetField(ref m_EnabledFlag, value, "EnabledFlag"); }
        }

        /// <summary>
        /// The SamplingIntervalDiagnosticsArray.
        /// </summary>
        [UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
        public SamplingIntervalDiagnosticsDataType[] SamplingIntervalDiagnosticsArray
        {
            get { return m_SamplingIntervalDiagnosticsArray; }
            set { SetField(ref m_SamplingIntervalDiagnosticsArray, value, "SamplingIntervalDiagnosticsArray"); }
        }

        /// <summary>
        /// The ServerDiagnosticsSummary.
        /// </summary>
        [UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
        public ServerDiagnosticsSummaryModel ServerDiagnosticsSummary { get; set; }

        /// <summary>
        /// The SessionsDiagnosticsSummary.
        /// </summary>
        [UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
        public SessionsDiagnosticsSummaryModel SessionsDiagnosticsSummary { get; set; }

        /// <summary>
        /// The SubscriptionDiagnosticsArray.
        /// </summary>
        [UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
        public SubscriptionDiagnosticsDataType[] SubscriptionDiagnosticsArray
        {
            get { return m_SubscriptionDiagnosticsArray; }
            set { SetField(ref m_SubscriptionDiagnosticsArray, value, "SubscriptionDiagnosticsArray"); }
        }
        #endregion
    }
}
