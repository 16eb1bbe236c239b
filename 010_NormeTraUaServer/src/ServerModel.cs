/*
 * Models the server object and serves its live values and methods. GetModelHandle remembers the
 * given ServerModel and attaches getters for the namespace array, server array, server status,
 * build info and current time. The array getters read the ServerManager, and the status and build
 * info getters copy from the remembered model. GetModelHandle must therefore succeed before those
 * two are read. As an IMethodDispatcher, every object or method id gets the same sync or async
 * dispatcher. That dispatcher picks one of four server methods by declaration id and forwards them
 * to an IServerMethods or IServerAsyncMethods implementation, from a property or from the instance
 * itself. Constructors either create default children or copy a template.
 */
using System;
using System.Linq;
using System.Collections.Generic;
using System.Threading.Tasks;
using NormeTra.UaServer;
using NormeTra.UaBase;

namespace NormeTra.UaServer
{
    /// <summary>
    /// Stores an instance of the ServerType.
    /// </summary>
    [UaTypeDefinition(NamespaceUri = "http://opcfoundation.org/UA/", NodeId = 2004u)]
    public class ServerModel : BaseObjectModel, IMethodDispatcher
    {
        #region Private Fields
        /// <summary>
        /// Assigned only in the ServerManager constructor; the namespace and server array getters
        /// read through it.
        /// </summary>
        private readonly ServerManager m_server;
        /// <summary>
        /// Replaced on every GetModelHandle call, and set to null when the instance is not a
        /// ServerModel. It can hold an instance other than this, and the status and build info
        /// getters read from it.
        /// </summary>
        private ServerModel m_model;
        /// <summary>
        /// Backing fields for the value properties, written through the base class SetField.
        /// </summary>
        private bool m_Auditing;
        private DateTime? m_EstimatedReturnTime;
        private TimeZoneDataType m_LocalTime;
        private string[] m_NamespaceArray;
        private string[] m_ServerArray;
        private byte m_ServiceLevel;
        private uint? m_UrisVersion;
        #endregion

        #region Public Members

        /// <summary>
        /// Called after the instance is created.
        /// </summary>
        /// <param name="server">The server.</param>
        public ServerModel(ServerManager server)
            : this()
        {
            // this() first creates the default child models, then the server is stored.
            m_server = server;
        }

        /// <summary>
        /// Returns the model handle associated for the source.
        /// </summary>
        /// <param name="namespaceUris">The namespace table.</param>
        /// <param name="instance">The instance.</param>
        /// <returns>The model handle or null if it does not exist.</returns>
        public override ModelHandle GetModelHandle(StringTable namespaceUris, object instance)
        {
            // Unlike the diagnostics model, any ServerModel is accepted, not only this one. Later
            // calls overwrite the remembered model, so the getters follow the most recent
            // successful instance.
            m_model = instance as ServerModel;

            if (m_model == null)
            {
                return null;
            }

            // A null handle or an empty mapping list is returned unchanged, with no getters
            // attached.
            ModelHandle modelHandle = ModelMapper.GetModelHandle(namespaceUris, m_model);

            if (modelHandle != null && modelHandle.Mappings.Count > 0)
            {
                foreach (ModelMapping mapping in modelHandle.Mappings)
                {
                    // Namespace array, server array and server status are matched as one-name
                    // paths directly under the server object.
                    if (mapping.BrowsePath.Length == 1 && mapping.BrowsePath[0] == (QualifiedName)"NamespaceArray") mapping.MappingData = new ModelMappingGetValueHandler[] { GetNamespaceArray };
                    if (mapping.BrowsePath.Length == 1 && mapping.BrowsePath[0] == (QualifiedName)"ServerArray") mapping.MappingData = new ModelMappingGetValueHandler[] { GetServerArray };
                    if (mapping.BrowsePath.Length == 1 && mapping.BrowsePath[0] == (QualifiedName)"ServerStatus") mapping.MappingData = new ModelMappingGetValueHandler[] { GetServerStatus };
                    // BuildInfo and CurrentTime are matched only on the second name of a two-name
                    // path, so the parent name is not checked.
                    if (mapping.BrowsePath.Length == 2 && mapping.BrowsePath[1] == (QualifiedName)"BuildInfo") mapping.MappingData = new ModelMappingGetValueHandler[] { GetBuildInfo };
                    if (mapping.BrowsePath.Length == 2 && mapping.BrowsePath[1] == (QualifiedName)"CurrentTime") mapping.MappingData = new ModelMappingGetValueHandler[] { GetCurrentTime };
                }
            }

            return modelHandle;
        }
        #endregion

        #region Public Members

        /// <summary>
        /// Returns the namespace array.
        /// </summary>
        private DataValue GetNamespaceArray(IMapperContext context)
        {
            // ToArray takes a fresh copy of the server's namespace URIs on every read, so later
            // table changes appear on the next read.
            return new DataValue
            {
                WrappedValue = new Variant(m_server.NamespaceUris.ToArray(), TypeInfo.Arrays.String),
                SourceTimestamp = DateTime.UtcNow,
                ServerTimestamp = DateTime.UtcNow
            };
        }

        /// <summary>
        /// Returns the server array.
        /// </summary>
        private DataValue GetServerArray(IMapperContext context)
        {
            // Server URIs come from the message context rather than from the ServerArray property
            // of this model.
            return new DataValue
            {
                WrappedValue = new Variant(m_server.MessageContext.ServerUris.ToArray(), TypeInfo.Arrays.String),
                SourceTimestamp = DateTime.UtcNow,
                ServerTimestamp = DateTime.UtcNow
            };
        }

        /// <summary>
        /// Returns the current time.
        /// </summary>
        private DataValue GetCurrentTime(IMapperContext context)
        {
            // The value and both timestamps are three separate clock reads, so they can differ by
            // a few ticks.
            return new DataValue
            {
                WrappedValue = new Variant(DateTime.UtcNow, TypeInfo.Scalars.DateTime),
                SourceTimestamp = DateTime.UtcNow,
                ServerTimestamp = DateTime.UtcNow
            };
        }

        /// <summary>
        /// Returns the server status.
        /// </summary>
        private DataValue GetServerStatus(IMapperContext context)
        {
            // Copies six build fields from the remembered model into a new BuildInfo. It needs
            // m_model to be set by a successful GetModelHandle; otherwise the first dereference
            // fails.
            var BuildInfo = new BuildInfo
            {
                ProductUri = m_model.ServerStatus.BuildInfo.ProductUri,
                ManufacturerName = m_model.ServerStatus.BuildInfo.ManufacturerName,
                ProductName = m_model.ServerStatus.BuildInfo.ProductName,
                SoftwareVersion = m_model.ServerStatus.BuildInfo.SoftwareVersion,
                BuildNumber = m_model.ServerStatus.BuildInfo.BuildNumber,
                BuildDate = m_model.ServerStatus.BuildInfo.BuildDate
            };

            // Only CurrentTime is taken fresh. Start time, state, shutdown countdown and reason
            // are the values stored on the remembered model's ServerStatus.
            var status = new ServerStatusDataType
            {
                StartTime = m_model.ServerStatus.StartTime,
                CurrentTime = DateTime.UtcNow,
                State = m_model.ServerStatus.State,
                BuildInfo = BuildInfo,
                SecondsTillShutdown = m_model.ServerStatus.SecondsTillShutdown,
                ShutdownReason = m_model.ServerStatus.ShutdownReason
            };

            return new DataValue
            {
                WrappedValue = new Variant(status, TypeInfo.Scalars.ExtensionObject),
                SourceTimestamp = DateTime.UtcNow,
                ServerTimestamp = DateTime.UtcNow
            };
        }

        /// <summary>
        /// Returns the build information.
        /// </summary>
        private DataValue GetBuildInfo(IMapperContext context)
        {
            // Builds the same six-field copy as GetServerStatus, so a field added to one should be
            // added to the other to keep both reads consistent.
            var BuildInfo = new BuildInfo
            {
                ProductUri = m_model.ServerStatus.BuildInfo.ProductUri,
                ManufacturerName = m_model.ServerStatus.BuildInfo.ManufacturerName,
                ProductName = m_model.ServerStatus.BuildInfo.ProductName,
                SoftwareVersion = m_model.ServerStatus.BuildInfo.SoftwareVersion,
                BuildNumber = m_model.ServerStatus.BuildInfo.BuildNumber,
                BuildDate = m_model.ServerStatus.BuildInfo.BuildDate
            };

            return new DataValue
            {
                WrappedValue = new Variant(BuildInfo, TypeInfo.Scalars.ExtensionObject),
                SourceTimestamp = DateTime.UtcNow,
                ServerTimestamp = DateTime.UtcNow
            };
        }

        /// <summary>
        /// Initializes a new instance with default children.
        /// </summary>
        public ServerModel()
            : this((ServerModel)null, null)
        {
        }

        /// <summary>
        /// Initializes a new instance as a copy of the template.
        /// </summary>
        /// <param name="template">The template to copy.</param>
        /// <param name="dummy">Not used.</param>
        public ServerModel(ServerModel template, DummyArgument dummy = null)
            : base(template, null)
        {
            // Without a template, five children are created. Namespaces, the arrays, LocalTime and
            // the nullable values stay null, and Auditing and ServiceLevel stay at their defaults.
            if (template == null)
            {
                ServerCapabilities = new ServerCapabilitiesModel();
                ServerDiagnostics = new ServerDiagnosticsModel();
                ServerRedundancy = new ServerRedundancyModel();
                ServerStatus = new ServerStatusModel();
                VendorServerInfo = new VendorServerInfoModel();
                return;
            }

            Auditing = template.Auditing;

            // Copied only when the template has a value; otherwise the property keeps its null
            // default.
            if (template.EstimatedReturnTime.HasValue)
            {
                EstimatedReturnTime = template.EstimatedReturnTime;
            }

            // The as cast yields null if Clone returns something other than a TimeZoneDataType.
            if (template.LocalTime != null)
            {
                LocalTime = template.LocalTime.Clone() as TimeZoneDataType;
            }

            // A shallow clone is enough for strings, which are immutable, so the copy cannot be
            // changed through the template's array.
            NamespaceArray = template.NamespaceArray == null ? null : template.NamespaceArray.Clone() as string[];

            // Namespaces is the only child copied conditionally; it is never created in the
            // no-template branch either, so it can be null.
            if (template.Namespaces != null)
            {
                Namespaces = new NamespacesModel(template.Namespaces, null);
            }

            ServerArray = template.ServerArray == null ? null : template.ServerArray.Clone() as string[];
            // These four children are always rebuilt from the template's children through their
            // own template constructors, giving the copy its own models.
            ServerCapabilities = new ServerCapabilitiesModel(template.ServerCapabilities, null);
            ServerDiagnostics = new ServerDiagnosticsModel(template.ServerDiagnostics, null);
            ServerRedundancy = new ServerRedundancyModel(template.ServerRedundancy, null);
            ServerStatus = new ServerStatusModel(template.ServerStatus, null);
            ServiceLevel = template.ServiceLevel;

            if (template.UrisVersion.HasValue)
            {
                UrisVersion = template.UrisVersion;
            }

            // VendorServerInfo is copied last, in the same way as the other children.
            VendorServerInfo = new VendorServerInfoModel(template.VendorServerInfo, null);
        }

        /// <summary>
        /// The Auditing.
        /// </summary>
        [UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
        public bool Auditing
        {
            get { return m_Auditing; }
            // Value properties route through SetField with their name, while child models are
            // plain auto-properties.
            set { SetField(ref m_Auditing, value, "Auditing"); }
        }

        /// <summary>
        /// The EstimatedReturnTime.
        /// </summary>
        [UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
        public DateTime? EstimatedReturnTime
        {
            get { return m_EstimatedReturnTime; }
            set { SetField(ref m_EstimatedReturnTime, value, "EstimatedReturnTime"); }
        }

        /// <summary>
        /// The LocalTime.
        /// </summary>
        [UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
        public TimeZoneDataType LocalTime
        {
            get { return m_LocalTime; }
            set { SetField(ref m_LocalTime, value, "LocalTime"); }
        }

        /// <summary>
        /// The NamespaceArray.
        /// </summary>
        [UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
        public string[] NamespaceArray
        {
            get { return m_NamespaceArray; }
            set { SetField(ref m_NamespaceArray, value, "NamespaceArray"); }
        }

        /// <summary>
        /// The Namespaces.
        /// </summary>
        [UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
        public NamespacesModel Namespaces { get; set; }

        /// <summary>
        /// The ServerArray.
        /// </summary>
        [UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
        public string[] ServerArray
        {
            get { return m_ServerArray; }
            set { SetField(ref m_ServerArray, value, "ServerArray"); }
        }

        /// <summary>
        /// The ServerCapabilities.
        /// </summary>
        [UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
        public ServerCapabilitiesModel ServerCapabilities { get; set; }

        /// <summary>
        /// The ServerDiagnostics.
        /// </summary>
        [UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
        public ServerDiagnosticsModel ServerDiagnostics { get; set; }

        /// <summary>
        /// The ServerRedundancy.
        /// </summary>
        [UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
        public ServerRedundancyModel ServerRedundancy { get; set; }

        /// <summary>
        /// The ServerStatus.
        /// </summary>
        [UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
        public ServerStatusModel ServerStatus { get; set; }

        /// <summary>
        /// The ServiceLevel.
        /// </summary>
        [UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
        public byte ServiceLevel
        {
            get { return m_ServiceLevel; }
            set { SetField(ref m_ServiceLevel, value, "ServiceLevel"); }
        }

        /// <summary>
        /// The UrisVersion.
        /// </summary>
        [UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
        public uint? UrisVersion
        {
            get { return m_UrisVersion; }
            set { SetField(ref m_UrisVersion, value, "UrisVersion"); }
        }

        /// <summary>
        /// The VendorServerInfo.
        /// </summary>
        [UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
        public VendorServerInfoModel VendorServerInfo { get; set; }

        /// <inheritdoc/>
        public virtual CallMethodEventHandler GetMethodDispatcher(
            RequestContext context,
            NodeId objectId,
            NodeId methodId)
        {
            // Neither the object id nor the method id is inspected here; DispatchMethod chooses
            // the method later by MethodDeclarationId.
            return DispatchMethod;
        }

        /// <inheritdoc/>
        public virtual CallAsyncMethodEventHandler GetAsyncMethodDispatcher(
            RequestContext context,
            NodeId objectId,
            NodeId methodId)
        {
            // Same as the sync case: one async dispatcher serves all ids, and selection happens
            // inside DispatchMethodAsync.
            return DispatchMethodAsync;
        }

        /// <summary>
        /// Calls a method defined on the instance.
        /// </summary>
        public virtual StatusCode DispatchMethod(
            RequestContext context,
            MethodHandle methodHandle,
            IList<Variant> inputArguments,
            List<StatusCode> inputArgumentResults,
            List<Variant> outputArguments)
        {
            // An implementation set through ServerMethods wins. Otherwise a subclass that itself
            // implements IServerMethods is used.
            IServerMethods methods = this.ServerMethods;

            if (methods == null)
            {
                methods = this as IServerMethods;
            }

            if (methods == null)
            {
                // With no implementation the sync path reports BadUserAccessDenied, whereas the
                // async path reports BadNotImplemented for the same case.
                return StatusCodes.BadUserAccessDenied;
            }

            // GetMonitoredItems takes one UInt32 input and returns two handle arrays. Inputs are
            // read by position without a count check, so the caller must supply every expected
            // argument.
            if (methodHandle.MethodDeclarationId == MethodIds.ServerType_GetMonitoredItems)
            {
                StatusCode statusCode =
                methods.GetMonitoredItems(
                    context,
                    this,
                    inputArguments[0].ToUInt32(),
                    out uint[] serverHandles,
                    out uint[] clientHandles);

                if (statusCode.IsGood())
                {
                    // Outputs are assigned by index, so outputArguments must already hold at least
                    // two slots. They are written only on a good status; otherwise the slots keep
                    // their previous contents.
                    outputArguments[0] = new Variant(serverHandles);
                    outputArguments[1] = new Variant(clientHandles);
                }

                return statusCode;
            }

            if (methodHandle.MethodDeclarationId == MethodIds.ServerType_RequestServerStateChange)
            {
                // Five inputs are read by position. The first is converted with GetValue and a
                // default fallback, so a value that cannot be read as a ServerState becomes the
                // default state.
                StatusCode statusCode =
                methods.RequestServerStateChange(
                    context,
                    this,
                    inputArguments[0].GetValue<ServerState>(default),
                    inputArguments[1].ToDateTime(),
                    inputArguments[2].ToUInt32(),
                    inputArguments[3].ToLocalizedText(),
                    inputArguments[4].ToBoolean());

                statusCode.IsGood();
                return statusCode;
            }

            if (methodHandle.MethodDeclarationId == MethodIds.ServerType_ResendData)
            {
                // ResendData takes one UInt32 input and produces no outputs, so only the status is
                // returned.
                StatusCode statusCode =
                methods.ResendData(
                    context,
                    this,
                    inputArguments[0].ToUInt32());

                statusCode.IsGood();
                return statusCode;
            }

            if (methodHandle.MethodDeclarationId == MethodIds.ServerType_SetSubscriptionDurable)
            {
                // Two UInt32 inputs. The revised lifetime is written into the first output slot
                // only when the call succeeds.
                StatusCode statusCode =
                methods.SetSubscriptionDurable(
                    context,
                    this,
                    inputArguments[0].ToUInt32(),
                    inputArguments[1].ToUInt32(),
                    out uint revisedLifetimeInHours);

                if (statusCode.IsGood())
                {
                    outputArguments[0] = new Variant(revisedLifetimeInHours);
                }

                return statusCode;
            }

            // Any other declaration id, including methods not declared on the server type, yields
            // BadMethodInvalid.
            return StatusCodes.BadMethodInvalid;
        }

        /// <summary>
        /// The GetMonitoredItems async Task.
        /// </summary>
        public struct GetMonitoredItemsAsyncResult
        {
            /// <summary>
            /// The StatusCode.
            /// </summary>
            public StatusCode StatusCode;
            /// <summary>
            /// The ServerHandles.
            /// </summary>
            public uint[] ServerHandles;
            /// <summary>
            /// The ClientHandles.
            /// </summary>
            public uint[] ClientHandles;
        }

        /// <summary>
        /// The interface to implement the synchronous methods.
        /// </summary>
        public IServerMethods ServerMethods { get; set; }

        /// <summary>
        /// The SetSubscriptionDurable async Task.
        /// </summary>
        public struct SetSubscriptionDurableAsyncResult
        {
            /// <summary>
            /// The StatusCode.
            /// </summary>
            public StatusCode StatusCode;
            /// <summary>
            /// The RevisedLifetimeInHours.
            /// </summary>
            public uint RevisedLifetimeInHours;
        }

        /// <summary>
        /// The interface to implement the asynchronous methods.
        /// </summary>
        public IServerAsyncMethods ServerAsyncMethods { get; set; }

        /// <summary>
        /// Calls a method defined on the instance.
        /// </summary>
        public virtual async Task<CallMethodResult> DispatchMethodAsync(
            RequestContext context,
            MethodHandle methodHandle,
            IList<Variant> inputArguments)
        {
            // Resolution order matches the sync path: the ServerAsyncMethods property first, then
            // the instance itself.
            IServerAsyncMethods serverAsyncMethods = this.ServerAsyncMethods;

            if (serverAsyncMethods == null)
            {
                serverAsyncMethods = this as IServerAsyncMethods;
            }

            // Fresh collections are created per call. Outputs are appended in declaration order.
            // Input results are never filled, so an empty collection is returned.
            StatusCodeCollection inputArgumentResults = new StatusCodeCollection();
            VariantCollection outputArguments = new VariantCollection();
            StatusCode statusCode;

            if (serverAsyncMethods == null)
            {
                // Every branch below assigns statusCode, so the result always carries a status
                // even when nothing is invoked.
                statusCode = StatusCodes.BadNotImplemented;
            }
            else if (methodHandle.MethodDeclarationId == MethodIds.ServerType_GetMonitoredItems)
            {
                // The request's cancellation token is passed on, and ConfigureAwait(false) lets
                // the continuation run without returning to the caller's synchronization context.
                GetMonitoredItemsAsyncResult outputargs =
                    await serverAsyncMethods.GetMonitoredItemsAsync(context, this, inputArguments[0].ToUInt32(), context.CancellationToken).ConfigureAwait(false);

                statusCode = outputargs.StatusCode;
                // Outputs are added only on a good status, so a failed call returns an empty
                // OutputArguments collection.
                if (statusCode.IsGood())
                {
                    outputArguments.Add(new Variant(outputargs.ServerHandles));
                    outputArguments.Add(new Variant(outputargs.ClientHandles));
                }
            }
            else if (methodHandle.MethodDeclarationId == MethodIds.ServerType_RequestServerStateChange)
            {
                // Same five positional inputs as the sync path; the awaited result is only a
                // status, with no outputs.
                statusCode =
                    await serverAsyncMethods.RequestServerStateChangeAsync(
                        context,
                        this,
                        inputArguments[0].GetValue<ServerState>(default),
                        inputArguments[1].ToDateTime(),
                        inputArguments[2].ToUInt32(),
                        inputArguments[3].ToLocalizedText(),
                        inputArguments[4].ToBoolean(),
                        context.CancellationToken).ConfigureAwait(false);
            }
            else if (methodHandle.MethodDeclarationId == MethodIds.ServerType_ResendData)
            {
                // One UInt32 input; only the status is kept.
                statusCode =
                    await serverAsyncMethods.ResendDataAsync(
                        context,
                        this,
                        inputArguments[0].ToUInt32(),
                        context.CancellationToken).ConfigureAwait(false);
            }
            else if (methodHandle.MethodDeclarationId == MethodIds.ServerType_SetSubscriptionDurable)
            {
                // The result struct carries the status and the revised lifetime, which becomes the
                // single output when the status is good.
                SetSubscriptionDurableAsyncResult outputargs = await
                    serverAsyncMethods.SetSubscriptionDurableAsync(
                        context,
                        this,
                        inputArguments[0].ToUInt32(),
                        inputArguments[1].ToUInt32(),
                        context.CancellationToken).ConfigureAwait(false);

                statusCode = outputargs.StatusCode;
                if (statusCode.IsGood())
                {
                    outputArguments.Add(new Variant(outputargs.RevisedLifetimeInHours));
                }
            }
            else
            {
                // Unrecognised declaration ids fall through to BadMethodInvalid, matching the sync
                // dispatcher.
                statusCode = StatusCodes.BadMethodInvalid;
            }

            // create the result.
            return new CallMethodResult()
            {
                StatusCode = statusCode,
                InputArgumentResults = inputArgumentResults,
                OutputArguments = outputArguments
            };
        }
        #endregion
    }
}
