/*
 * Keeps the server-side model of an OPC UA PubSub DataSetReader and drives the live reader behind
 * it. The internal constructor reads a DataSetReaderDataType configuration, resolves a security
 * group and builds either a subscribed data set model or a link to a standalone data set, and then
 * asks the owning reader group for an IDataSetReader that feeds received messages into a sink.
 * Update applies a new configuration to an existing instance and rebuilds that reader, and
 * ToDataType turns the model back into a configuration. Diagnostics events from the reader are
 * posted through a synchronization context into counter and live-value variables. The two method
 * dispatchers route CreateDataSetMirror and CreateTargetVariables calls to a pluggable handler
 * object.
 */
#region Using Directives

using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.ComponentModel;
using System.IO;
using System.Threading.Tasks;
using NormeTra.UaBase;

#endregion

namespace NormeTra.UaServer
{
	/// <summary>
	/// Stores an instance of the DataSetReaderType object.
	/// </summary>
	[UaTypeDefinition(NodeId = 15306, NamespaceUri = Namespaces.OpcUa)]
	public class DataSetReaderModel : BaseObjectModel, IDisposable, IMethodDispatcher
	{
		/// <summary>
		/// Exposed as the node's NodeId attribute rather than as a child node, as the attribute
		/// flag shows.
		/// </summary>
		[UaInstanceDeclaration(AttributeId = Attributes.NodeId, IsAttribute = true)]
		public NodeId NodeId { get; set; }

		/// <summary>
		/// Can be called to create an instance.
		/// </summary>
		public DataSetReaderModel() : this(null, null)
		{
		}

		/// <summary>
		/// Set only by the internal constructor, when the reader targets a standalone subscribed
		/// data set. In that case SubscribedDataSet is not built, and GetSink, Update and
		/// ToDataType all give this field priority.
		/// </summary>
		private readonly ISubscribedDataSet m_dataSet;
		/// <summary>
		/// Creates a new instance from a template.
		/// </summary>
		public DataSetReaderModel(DataSetReaderModel template, DummyArgument dummy = null) : base(template)
		{
			// A null template, which is what the parameterless constructor passes, yields an empty
			// model with only Status and SubscribedDataSet created. No reader, security group or
			// diagnostics counters are set up here.
			if (template == null)
			{
				Status = new PubSubStatusModel();
				SubscribedDataSet = new SubscribedDataSetModel();
				return;
			}

			DataSetFieldContentMask = template.DataSetFieldContentMask;

			// Metadata is cloned so the copy does not share a mutable object with the template.
			// The cast through DataTypeSchemaHeader selects which Clone is called.
			DataSetMetaData = template.DataSetMetaData == null ? null : (DataSetMetaDataType)((DataTypeSchemaHeader)template.DataSetMetaData).Clone();

			// Array.Clone is shallow, so both models still share the KeyValuePair elements
			// themselves.
			DataSetReaderProperties = template.DataSetReaderProperties == null ? null : (KeyValuePair[])template.DataSetReaderProperties.Clone();

			DataSetWriterId = template.DataSetWriterId;

			if (template.Diagnostics != null)
			{
				// Nested models are copied through their own copy constructors when present, so
				// they are not shared with the template.
				Diagnostics = new PubSubDiagnosticsDataSetReaderModel(template.Diagnostics);
			}

			HeaderLayoutUri = (template.HeaderLayoutUri == null) ? null : ((string)template.HeaderLayoutUri.Clone());

			KeyFrameCount = template.KeyFrameCount;

			MessageReceiveTimeout = template.MessageReceiveTimeout;

			if (template.MessageSettings != null)
			{
				MessageSettings = new DataSetReaderMessageModel(template.MessageSettings);
			}

			PublisherId = template.PublisherId;

			if (template.SecurityGroupId != null)
			{
				SecurityGroupId = (template.SecurityGroupId == null) ? null : ((string)template.SecurityGroupId.Clone());
			}

			if (template.SecurityKeyServices != null)
			{
				SecurityKeyServices = (EndpointDescription[])template.SecurityKeyServices.Clone();
			}

			if (template.SecurityMode != null)
			{
				SecurityMode = template.SecurityMode;
			}

			// Status and SubscribedDataSet are copied without a null check, unlike the optional
			// members above.
			Status = new PubSubStatusModel(template.Status);

			SubscribedDataSet = new SubscribedDataSetModel(template.SubscribedDataSet);

			if (template.TransportSettings != null)
			{
				TransportSettings = new DataSetReaderTransportModel(template.TransportSettings);
			}

			WriterGroupId = template.WriterGroupId;
		}

		/// <summary>
		/// Gets or sets the DataSetFieldContentMask.
		/// </summary>
		/// <value>The DataSetFieldContentMask.</value>
		[UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
		public DataSetFieldContentMask DataSetFieldContentMask
		{
			get { return m_DataSetFieldContentMask; }
			// Like the other SetField-backed properties, assignment is routed through the base
			// model's SetField together with the property name.
			set { SetField(ref m_DataSetFieldContentMask, value, nameof(DataSetFieldContentMask)); }
		}
		private DataSetFieldContentMask m_DataSetFieldContentMask;

		/// <summary>
		/// Gets or sets the DataSetMetaData.
		/// </summary>
		/// <value>The DataSetMetaData.</value>
		[UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
		public DataSetMetaDataType DataSetMetaData
		{
			get { return m_DataSetMetaData; }
			set { SetField(ref m_DataSetMetaData, value, nameof(DataSetMetaData)); }
		}
		private DataSetMetaDataType m_DataSetMetaData;

		/// <summary>
		/// Gets or sets the DataSetReaderProperties.
		/// </summary>
		/// <value>The DataSetReaderProperties.</value>
		[UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
		public KeyValuePair[] DataSetReaderProperties
		{
			get { return m_DataSetReaderProperties; }
			set { SetField(ref m_DataSetReaderProperties, value, nameof(DataSetReaderProperties)); }
		}
		private KeyValuePair[] m_DataSetReaderProperties;

		/// <summary>
		/// Gets or sets the DataSetWriterId.
		/// </summary>
		/// <value>The DataSetWriterId.</value>
		[UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
		public UInt16 DataSetWriterId
		{
			get { return m_DataSetWriterId; }
			set { SetField(ref m_DataSetWriterId, value, nameof(DataSetWriterId)); }
		}
		private UInt16 m_DataSetWriterId;


		/// <summary>
		/// Gets the Diagnostics.
		/// </summary>
		/// <value>The Diagnostics.</value>
		[UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
		public PubSubDiagnosticsDataSetReaderModel Diagnostics { get; set; }


		/// <summary>
		/// Gets or sets the HeaderLayoutUri.
		/// </summary>
		/// <value>The HeaderLayoutUri.</value>
		[UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
		public String HeaderLayoutUri
		{
			get { return m_HeaderLayoutUri; }
			set { SetField(ref m_HeaderLayoutUri, value, nameof(HeaderLayoutUri)); }
		}
		private String m_HeaderLayoutUri;

		/// <summary>
		/// Gets or sets the KeyFrameCount.
		/// </summary>
		/// <value>The KeyFrameCount.</value>
		[UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
		public UInt32 KeyFrameCount
		{
			get { return m_KeyFrameCount; }
			set { SetField(ref m_KeyFrameCount, value, nameof(KeyFrameCount)); }
		}
		private UInt32 m_KeyFrameCount;

		/// <summary>
		/// Gets or sets the MessageReceiveTimeout.
		/// </summary>
		/// <value>The MessageReceiveTimeout.</value>
		[UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
		public Double MessageReceiveTimeout
		{
			get { return m_MessageReceiveTimeout; }
			set { SetField(ref m_MessageReceiveTimeout, value, nameof(MessageReceiveTimeout)); }
		}
		private Double m_MessageReceiveTimeout;


		/// <summary>
		/// Gets the MessageSettings.
		/// </summary>
		/// <value>The MessageSettings.</value>
		[UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
		public DataSetReaderMessageModel MessageSettings { get; set; }

		/// <summary>
		/// Gets or sets the PublisherId.
		/// </summary>
		/// <value>The PublisherId.</value>
		[UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
		public Object PublisherId
		{
			get { return m_PublisherId; }
			set { SetField(ref m_PublisherId, value, nameof(PublisherId)); }
		}
		private Object m_PublisherId;

		/// <summary>
		/// Gets or sets the SecurityGroupId.
		/// </summary>
		/// <value>The SecurityGroupId.</value>
		[UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
		public String SecurityGroupId
		{
			get { return m_SecurityGroupId; }
			set { SetField(ref m_SecurityGroupId, value, nameof(SecurityGroupId)); }
		}
		private String m_SecurityGroupId;

		/// <summary>
		/// Gets or sets the SecurityKeyServices.
		/// </summary>
		/// <value>The SecurityKeyServices.</value>
		[UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
		public EndpointDescription[] SecurityKeyServices
		{
			get { return m_SecurityKeyServices; }
			set { SetField(ref m_SecurityKeyServices, value, nameof(SecurityKeyServices)); }
		}
		private EndpointDescription[] m_SecurityKeyServices;

		/// <summary>
		/// Gets or sets the SecurityMode.
		/// </summary>
		/// <value>The SecurityMode.</value>
		[UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
		public MessageSecurityMode? SecurityMode
		{
			get { return m_SecurityMode; }
			set { SetField(ref m_SecurityMode, value, nameof(SecurityMode)); }
		}
		private MessageSecurityMode? m_SecurityMode;


		/// <summary>
		/// Gets the Status.
		/// </summary>
		/// <value>The Status.</value>
		[UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
		public PubSubStatusModel Status { get; set; }


		/// <summary>
		/// Gets the SubscribedDataSet.
		/// </summary>
		/// <value>The SubscribedDataSet.</value>
		[UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
		public SubscribedDataSetModel SubscribedDataSet { get; set; }


		/// <summary>
		/// Gets the TransportSettings.
		/// </summary>
		/// <value>The TransportSettings.</value>
		[UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
		public DataSetReaderTransportModel TransportSettings { get; set; }

		/// <summary>
		/// Gets or sets the WriterGroupId.
		/// </summary>
		/// <value>The WriterGroupId.</value>
		[UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
		public UInt16 WriterGroupId
		{
			get { return m_WriterGroupId; }
			set { SetField(ref m_WriterGroupId, value, nameof(WriterGroupId)); }
		}
		private UInt16 m_WriterGroupId;
		/// <summary>
		/// The same handler is returned whatever the object or method id is. DispatchMethod itself
		/// decides by method declaration id.
		/// </summary>
		public virtual CallMethodEventHandler GetMethodDispatcher(RequestContext context, NodeId objectId, NodeId methodId)
		{
			return DispatchMethod;
		}

		public virtual CallAsyncMethodEventHandler GetAsyncMethodDispatcher(RequestContext context, NodeId objectId, NodeId methodId)
		{
			return DispatchMethodAsync;
		}

		/// <summary>
		/// Gets or sets an object implementing IDataSetReaderMethods.
		/// If none set, tries to cast this instance into IDataSetReaderMethods.
		/// </summary>
		public IDataSetReaderMethods DataSetReaderMethods { get; set; }

		/// <summary>
		/// Processes a method.
		/// </summary>
		public virtual StatusCode DispatchMethod(RequestContext context, MethodHandle methodHandle, IList<Variant> inputArguments, List<StatusCode> inputArgumentResults, List<Variant> outputArguments)
		{
			// An explicitly assigned DataSetReaderMethods takes precedence over this instance
			// implementing the interface. If neither is available, the call fails with
			// BadUserAccessDenied.
			var instance = DataSetReaderMethods ?? this as IDataSetReaderMethods;
			if (instance == null) return StatusCodes.BadUserAccessDenied;

			// Both branches read inputArguments[0] and [1] and write outputArguments[0] on
			// success. The input list must therefore hold two entries, and the output list must
			// already contain a slot, because a List indexer cannot append.
			if (methodHandle.MethodDeclarationId == MethodIds.DataSetReaderType_CreateDataSetMirror)
			{
				NodeId parentNode;
				// A null first argument is passed as a null name, and any other value is passed
				// through ToString. A missing role-permission array becomes null.
				var result = instance.CreateDataSetMirror(context, this, inputArguments[0].IsNull ? null : inputArguments[0].ToString(), inputArguments[1].GetValue<RolePermissionType[]>(null), out parentNode);
				if (result.IsGood())
				{
					outputArguments[0] = new Variant(parentNode);
				}
				return result;
			}

			if (methodHandle.MethodDeclarationId == MethodIds.DataSetReaderType_CreateTargetVariables)
			{
				StatusCode[] addResults;
				// A missing configuration version is replaced by a default
				// ConfigurationVersionDataType rather than null.
				var result = instance.CreateTargetVariables(context, this, inputArguments[0].GetValue(new ConfigurationVersionDataType()), inputArguments[1].GetValue<FieldTargetDataType[]>(null), out addResults);
				if (result.IsGood())
				{
					outputArguments[0] = new Variant(addResults);
				}
				return result;
			}

			// Any other method declaration id is rejected as BadMethodInvalid.
			return StatusCodes.BadMethodInvalid;
		}


		/// <summary>
		/// Gets or sets an object implementing IDataSetReaderAsyncMethods.
		/// If none set, tries to cast this instance into IDataSetReaderAsyncMethods.
		/// </summary>
		public IDataSetReaderAsyncMethods DataSetReaderAsyncMethods { get; set; }

		/// <summary>
		/// Async methods cannot have out parameters, so this struct carries the status together
		/// with the value that the synchronous form returns through out.
		/// </summary>
		public struct CreateDataSetMirrorAsyncResult
		{
			public StatusCode StatusCode;
			public NodeId ParentNodeId;
		}

		/// <summary>
		/// Async counterpart of the out addResults parameter of CreateTargetVariables, paired with
		/// its status.
		/// </summary>
		public struct CreateTargetVariablesAsyncResult
		{
			public StatusCode StatusCode;
			public StatusCode[] AddResults;
		}

		/// <summary>
		/// Processes a method.
		/// </summary>
		public virtual async Task<CallMethodResult> DispatchMethodAsync(RequestContext context, MethodHandle methodHandle, IList<Variant> inputArguments)
		{
			// Unlike DispatchMethod, a missing handler here gives BadNotImplemented, and the
			// output arguments are appended to a fresh collection. InputArgumentResults is always
			// returned empty.
			var instance = DataSetReaderAsyncMethods ?? this as IDataSetReaderAsyncMethods;
			var inputArgumentResults = new StatusCodeCollection();
			var outputArguments = new VariantCollection();

			StatusCode result;
			if (instance == null)
			{
				result = StatusCodes.BadNotImplemented;
			}

			else if (methodHandle.MethodDeclarationId == MethodIds.DataSetReaderType_CreateDataSetMirror)
			{
				// The request's cancellation token is handed to the handler. ConfigureAwait(false)
				// means the code after the await does not resume on the caller's context.
				var r = await instance.CreateDataSetMirrorAsync(context, this, inputArguments[0].IsNull ? null : inputArguments[0].ToString(), inputArguments[1].GetValue<RolePermissionType[]>(null), context.CancellationToken).ConfigureAwait(false);
				result = r.StatusCode;
				if (result.IsGood())
				{
					outputArguments.Add(new Variant(r.ParentNodeId));
				}
			}

			else if (methodHandle.MethodDeclarationId == MethodIds.DataSetReaderType_CreateTargetVariables)
			{
				var r = await instance.CreateTargetVariablesAsync(context, this, inputArguments[0].GetValue(new ConfigurationVersionDataType()), inputArguments[1].GetValue<FieldTargetDataType[]>(null), context.CancellationToken).ConfigureAwait(false);
				result = r.StatusCode;
				if (result.IsGood())
				{
					outputArguments.Add(new Variant(r.AddResults));
				}
			}

			else
			{
				result = StatusCodes.BadMethodInvalid;
			}

			// Every path, including the failures, produces a CallMethodResult. Output arguments
			// are filled only when the status is good.
			return new CallMethodResult
			{
				StatusCode = result,
				InputArgumentResults = inputArgumentResults,
				OutputArguments = outputArguments,
			};
		}

		/// <summary>
		/// m_synchronizationContext is null for instances made by the public constructors, hence
		/// the null-conditional call. The status is disabled before the live reader is unhooked and
		/// disposed.
		/// </summary>
		public void Dispose()
		{
			m_synchronizationContext?.Dispose();
			Status.Disable();
			DisposeDataSetReader();
		}

		/// <summary>
		/// Gets the name.
		/// </summary>
		public String Name { get; }
		/// <summary>
		/// Property key used both to read role ids out of the configuration and to write them back
		/// when persist-only data is requested. Its name carries the prefix that
		/// ExtractDataSetReaderProperties strips.
		/// </summary>
		private static readonly QualifiedName s_rolePermissionName = new QualifiedName("persistonly-RolePermissions");
		/// <summary>
		/// Parent path plus this reader's Name, as built in the internal constructor.
		/// </summary>
		internal IEnumerable<String> FullPath => m_fullPath;
		private readonly SynchronizationContextPoster m_synchronizationContext;
		private readonly IPubSubSecurityGroupProvider m_securityProvider;
		/// <summary>
		/// Counters kept as fields so DataSetReader_DiagnosticsUpdated can set them directly.
		/// m_forcedKeyReset is updated even when it is not added to Diagnostics.Counters.
		/// </summary>
		private readonly PubSubDiagnosticsCounterModel m_outOfOrderMessages, m_missedMessagesBySequenceNumber, m_missedMessagesByTimeout, m_forcedKeyReset;
		private readonly String[] m_fullPath;
		private IDataSetReader m_dataSetReader;
		private IPubSubSecurityGroup m_securityGroup;
		/// <summary>
		/// Role ids handed to the sink in GetSink and persisted through GetDataSetReaderProperties.
		/// </summary>
		private NodeId[] m_roleIds;

		/// <summary>
		/// Node id of the standalone data set. It is assigned only when the internal constructor
		/// receives one.
		/// </summary>
		[UaReference(ReferenceTypeId = ReferenceTypes.HasComponent)]
		public NodeId ReferencedDataSet { get; }

		private IReaderGroup m_readerGroup;

		public IReaderGroup ReaderGroup
		{
			get { return m_readerGroup; }
			// The internal constructor's PropertyChanged handler watches this property name to
			// rebuild or dispose the live reader.
			set { SetField(ref m_readerGroup, value, nameof(ReaderGroup)); }
		}

		/// <summary>
		/// Set once at construction. It decides whether the security token id and the forced key
		/// reset counter appear in the diagnostics.
		/// </summary>
		public bool CanUseSecurityGroups { get; }

		internal DataSetReaderModel(IReaderGroup readerGroup, IEnumerable<string> parentPath, bool canUseSecurityGroups,
			DataSetReaderDataType configuration, ISubscribedDataSet dataSet, IPubSubVariableService variableService,
			IPubSubSecurityGroupProvider securityProvider, NodeId[] roles)
		{
			if (readerGroup == null) throw new ArgumentNullException(nameof(readerGroup));
			if (parentPath == null) throw new ArgumentNullException(nameof(parentPath));
			if (configuration == null) throw new ArgumentNullException(nameof(configuration));
			// The metadata is validated before any state is assigned, so a failure leaves nothing
			// half-built.
			configuration.DataSetMetaData.Validate();

			m_synchronizationContext = SynchronizationContextPoster.Create();
			m_securityProvider = securityProvider;

			Name = configuration.Name;
			// For example, a parent path of Conn1, Group1 and a Name of Reader1 gives Conn1,
			// Group1, Reader1. This path is also handed to a mirror model.
			m_fullPath = new List<string>(parentPath) { Name }.ToArray();

			DataSetFieldContentMask = configuration.DataSetFieldContentMask;
			DataSetMetaData = configuration.DataSetMetaData;
			DataSetWriterId = configuration.DataSetWriterId;
			HeaderLayoutUri = configuration.HeaderLayoutUri;
			KeyFrameCount = configuration.KeyFrameCount;
			MessageReceiveTimeout = configuration.MessageReceiveTimeout;
			// PublisherId is kept unwrapped from its Variant. CreateDataSetReader and ToDataType
			// wrap it again.
			PublisherId = configuration.PublisherId.Value;
			SecurityGroupId = configuration.SecurityGroupId;
			// The collection is cast to a List to copy it into an array, and null stays null.
			SecurityKeyServices = ((List<EndpointDescription>)configuration.SecurityKeyServices)?.ToArray();
			SecurityMode = configuration.SecurityMode;
			CanUseSecurityGroups = canUseSecurityGroups;
			WriterGroupId = configuration.WriterGroupId;
			MessageSettings = CreateMessageSettings(configuration.MessageSettings);
			TransportSettings = CreateTransportSettings(configuration.TransportSettings);
			DataSetReaderProperties = ExtractDataSetReaderProperties(configuration, out var propRoles);
			// A security group is resolved only for a real security mode. With None or Invalid,
			// m_securityGroup stays null.
			if (SecurityMode != MessageSecurityMode.None && SecurityMode != MessageSecurityMode.Invalid)
			{
				m_securityGroup = securityProvider.GetSecurityGroup(SecurityKeyServices, SecurityGroupId);
			}

			// Roles passed in by the caller override any roles found in the persist-only property.
			m_roleIds = roles ?? propRoles;
			// A standalone data set and a locally built SubscribedDataSet are alternatives. Only
			// the local model gets a HasWriteError listener.
			if (dataSet != null)
			{
				m_dataSet = dataSet;
				ReferencedDataSet = m_dataSet.NodeId;
			}
			else
			{
				SubscribedDataSet = CreateSubscribedDataSet(m_fullPath, configuration.SubscribedDataSet, configuration.DataSetMetaData, variableService);
				if (SubscribedDataSet != null)
				{
					SubscribedDataSet.PropertyChanged += SubscribedDataSet_PropertyChanged;
				}
			}
			m_outOfOrderMessages = new PubSubDiagnosticsCounterModel("OutOfOrderMessages") { Classification = PubSubDiagnosticsCounterClassification.Error, DiagnosticsLevel = DiagnosticsLevel.Basic, Active = true };
			m_missedMessagesBySequenceNumber = new PubSubDiagnosticsCounterModel("MissedMessagesBySequenceNumber") { Classification = PubSubDiagnosticsCounterClassification.Error, DiagnosticsLevel = DiagnosticsLevel.Basic, Active = true };
			m_missedMessagesByTimeout = new PubSubDiagnosticsCounterModel("MissedMessagesByTimeout") { Classification = PubSubDiagnosticsCounterClassification.Error, DiagnosticsLevel = DiagnosticsLevel.Basic, Active = true };
			m_forcedKeyReset = new PubSubDiagnosticsCounterModel("ForcedKeyReset") { Classification = PubSubDiagnosticsCounterClassification.Information, DiagnosticsLevel = DiagnosticsLevel.Basic, Active = true };
			// The live values always include the sequence number, status code and versions, and
			// only the three error counters are registered by default.
			Diagnostics = new PubSubDiagnosticsDataSetReaderModel {
				LiveValues = {
						MessageSequenceNumber = new BaseDataVariableModel<UInt16>(),
						StatusCode = new BaseDataVariableModel<StatusCode>(),
						MajorVersion = new BaseDataVariableModel<UInt32>(),
						MinorVersion = new BaseDataVariableModel<UInt32>()
					},
				Counters = { m_outOfOrderMessages, m_missedMessagesBySequenceNumber, m_missedMessagesByTimeout }
			};
			// The security token live value and the forced key reset counter are exposed only when
			// security groups can be used.
			if (CanUseSecurityGroups)
			{
				Diagnostics.LiveValues.SecurityTokenID = new BaseDataVariableModel<UInt32>();
				Diagnostics.Counters.Add(m_forcedKeyReset);
			}

			// Status exists and ReaderGroup is set before CreateDataSetReader, which needs both.
			// The PropertyChanged handler is attached afterwards, so the ReaderGroup assignment
			// here does not trigger a second build.
			Status = new PubSubStatusModel();
			ReaderGroup = readerGroup;
			Status.SetEnabled(configuration.Enabled);
			CreateDataSetReader();
			Status.IsConfiguring = false;

			// Once attached, a reported ReaderGroup change rebuilds the reader, or disposes it
			// when the group is cleared. Both are skipped while Status.IsConfiguring is true.
			PropertyChanged += (s, e) => {
				if (e.PropertyName == nameof(ReaderGroup) && !Status.IsConfiguring)
				{
					if (ReaderGroup != null)
					{
						CreateDataSetReader();
					}
					else
					{
						DisposeDataSetReader();
					}
				}
			};
		}

		/// <summary>
		/// While in this state, ReaderGroup changes leave the live reader as it is, until
		/// LeaveConfiguringState.
		/// </summary>
		internal void EnterConfiguringState()
		{
			Status.IsConfiguring = true;
		}

		internal void LeaveConfiguringState()
		{
			Status.IsConfiguring = false;
		}

		/// <summary>
		/// The message, transport and subscribed data set sections must keep the same presence as
		/// before. A section present on only one side gives BadRequestNotAllowed, and the checks
		/// return at the first failure, before any top-level property below is assigned. A null
		/// Name in the configuration is accepted, while a different name throws.
		/// </summary>
		internal StatusCode Update(DataSetReaderDataType configuration, NodeId[] roles)
		{
			if (configuration == null) throw new ArgumentNullException(nameof(configuration));
			if (ReaderGroup == null) throw new InvalidOperationException("ReaderGroup needs to be set before update.");
			if (configuration.Name != null && configuration.Name != Name) throw new InvalidOperationException("The name of a DataSetReader cannot be changed.");

			if (MessageSettings != null)
			{
				if (configuration.MessageSettings != null)
				{
					var result = MessageSettings.Update(configuration.MessageSettings);
					if (result.IsBad()) return result;
				}
				else return StatusCodes.BadRequestNotAllowed;
			}
			else if (configuration.MessageSettings != null)
			{
				return StatusCodes.BadRequestNotAllowed;
			}

			if (TransportSettings != null)
			{
				if (configuration.TransportSettings != null)
				{
					var result = TransportSettings.Update(configuration.TransportSettings);
					if (result.IsBad()) return result;
				}
				else return StatusCodes.BadRequestNotAllowed;
			}
			else if (configuration.TransportSettings != null)
			{
				return StatusCodes.BadRequestNotAllowed;
			}

			if (SubscribedDataSet != null)
			{
				if (configuration.SubscribedDataSet != null)
				{
					var result = SubscribedDataSet.Update(configuration.SubscribedDataSet, DataSetMetaData);
					if (result.IsBad()) return result;
				}
				else return StatusCodes.BadRequestNotAllowed;
			}
			else if (configuration.SubscribedDataSet != null)
			{
				// A reader tied to a standalone data set accepts only a reference to that same
				// data set by name. With neither model nor link, any subscribed data set in the
				// configuration is refused.
				var standaloneSubscribedDataSet = configuration.SubscribedDataSet as StandaloneSubscribedDataSetRefDataType;
				if (standaloneSubscribedDataSet == null || m_dataSet == null || standaloneSubscribedDataSet.DataSetName != m_dataSet.Name) return StatusCodes.BadRequestNotAllowed;
			}

			DataSetFieldContentMask = configuration.DataSetFieldContentMask;
			DataSetMetaData = configuration.DataSetMetaData;
			DataSetReaderProperties = ExtractDataSetReaderProperties(configuration, out var propRoles);
			DataSetWriterId = configuration.DataSetWriterId;
			HeaderLayoutUri = configuration.HeaderLayoutUri;
			KeyFrameCount = configuration.KeyFrameCount;
			MessageReceiveTimeout = configuration.MessageReceiveTimeout;
			PublisherId = configuration.PublisherId.Value;
			WriterGroupId = configuration.WriterGroupId;
			// A mode of Invalid clears all security settings. Otherwise the security group is
			// fetched again only when the mode, group id or key services change.
			if (configuration.SecurityMode != MessageSecurityMode.Invalid)
			{
				// For example, with the mode unchanged at SignAndEncrypt and the group id changing
				// from g1 to g2, the group is fetched again. With the mode changing to None,
				// m_securityGroup is cleared.
				var modeChanged = configuration.SecurityMode != SecurityMode;
				SecurityMode = configuration.SecurityMode;
				var securityKeyServices = ((List<EndpointDescription>)configuration.SecurityKeyServices)?.ToArray();
				if (modeChanged || configuration.SecurityGroupId != SecurityGroupId
					|| !TypeUtils.IsEqual(securityKeyServices, SecurityKeyServices))
				{
					SecurityGroupId = configuration.SecurityGroupId;
					SecurityKeyServices = securityKeyServices;
					if (SecurityMode != MessageSecurityMode.None && SecurityMode != MessageSecurityMode.Invalid)
					{
						m_securityGroup = m_securityProvider.GetSecurityGroup(SecurityKeyServices, SecurityGroupId);
					}
					else
					{
						m_securityGroup = null;
					}
				}
			}
			else
			{
				SecurityMode = MessageSecurityMode.Invalid;
				SecurityGroupId = null;
				SecurityKeyServices = null;
				m_securityGroup = null;
			}

			// Null roles become an empty array.
			m_roleIds = roles ?? Array.Empty<NodeId>();
			Status.SetEnabled(configuration.Enabled);
			// Properties and security state are already updated at this point. A failure while
			// building the reader is reported as a status code rather than thrown.
			try
			{
				CreateDataSetReader();
			}
			catch (Exception e)
			{
				return new StatusCode(e);
			}

			return StatusCodes.Good;
		}

		/// <summary>
		/// The previous reader is always disposed first, so at most one live reader exists per
		/// model. ReaderGroup must be non-null, and every caller ensures this.
		/// </summary>
		private void CreateDataSetReader()
		{
			DisposeDataSetReader();
			var sink = GetSink();
			var dataSetReader = ReaderGroup.CreateDataSetReader(new Variant(PublisherId), WriterGroupId, DataSetWriterId, DataSetMetaData, DataSetFieldContentMask, MessageReceiveTimeout, KeyFrameCount, HeaderLayoutUri, SecurityMode, m_securityGroup, DataSetReaderProperties, TransportSettings?.ToDataType(), MessageSettings?.ToDataType(), sink);
			dataSetReader.DiagnosticsUpdated += DataSetReader_DiagnosticsUpdated;
			m_dataSetReader = dataSetReader;
			Status.PubSubElement = dataSetReader;
		}

		/// <summary>
		/// Priority is the standalone data set, then the local subscribed model, then a sink that
		/// drops everything. Each real sink receives the current role ids.
		/// </summary>
		private IDataSetMessageSink GetSink()
		{
			if (m_dataSet != null) return m_dataSet.GetSink(m_roleIds);
			if (SubscribedDataSet != null) return SubscribedDataSet.GetSink(m_roleIds);
			return new DummySink();
		}

		/// <summary>
		/// No-op sink used when the reader has no target. Messages are received but not stored.
		/// </summary>
		private class DummySink : IDataSetMessageSink
		{
			public void Dispose()
			{
			}

			public void OnError(StatusCode error)
			{
			}

			public void OnNext(IList<DataSetMessage> messages)
			{
			}

			public void OnStart()
			{
			}

			public void OnStop()
			{
			}
		}
		
		/// <summary>
		/// Safe to call repeatedly, because it acts only when a reader exists. The event is
		/// unhooked before Dispose so no late diagnostics reach this model.
		/// </summary>
		private void DisposeDataSetReader()
		{
			if (m_dataSetReader != null)
			{
				m_dataSetReader.DiagnosticsUpdated -= DataSetReader_DiagnosticsUpdated;
				m_dataSetReader.Dispose();
				m_dataSetReader = null;
				Status.PubSubElement = null;
			}
		}

		/// <summary>
		/// The event may be raised off the model's thread, so all writes to diagnostic variables
		/// are posted to the synchronization context captured at construction.
		/// </summary>
		private void DataSetReader_DiagnosticsUpdated(object sender, DataSetReaderDiagnosticsEventArgs e)
		{
			m_synchronizationContext.Post(() => {
				// Raw counters are set before UpdateTotalCounters so the totals are computed from
				// the new values.
				Diagnostics.Counters.FailedDataSetMessages.SetRawCounterValue(e.FailedDataSetMessagesCounter);
				m_outOfOrderMessages.SetRawCounterValue(e.OutOfOrderMessagesCounter);
				m_missedMessagesBySequenceNumber.SetRawCounterValue(e.MissedMessagesBySequenceNumberCounter);
				m_missedMessagesByTimeout.SetRawCounterValue(e.MissedMessagesByTimeoutCounter);
				m_forcedKeyReset.SetRawCounterValue(e.ForcedKeyResetCounter);

				Diagnostics.UpdateTotalCounters();

				// Live values are written only if their variable exists. A missing version gives 0
				// for both major and minor.
				if (Diagnostics.LiveValues.MajorVersion != null) Diagnostics.LiveValues.MajorVersion.Value = e.Version?.MajorVersion ?? 0;
				if (Diagnostics.LiveValues.MinorVersion != null) Diagnostics.LiveValues.MinorVersion.Value = e.Version?.MinorVersion ?? 0;
				if (Diagnostics.LiveValues.StatusCode != null) Diagnostics.LiveValues.StatusCode.Value = e.StatusCode;
				if (Diagnostics.LiveValues.MessageSequenceNumber != null)
				{
					// The sequence number is narrowed to UInt16, and the status code produced by
					// the conversion is attached to the Value attribute.
					Diagnostics.LiveValues.MessageSequenceNumber.Value = DataSetMessage.SequenceNumberToUInt16(e.SequenceNumber, out var nne);
					Diagnostics.LiveValues.MessageSequenceNumber.SetStatusCode(nameof(BaseDataVariableModel<UInt16>.Value), nne);
				}
				// A missing token id or time to next token is written as 0.
				if (Diagnostics.LiveValues.SecurityTokenID != null) Diagnostics.LiveValues.SecurityTokenID.Value = e.SecurityTokenId.GetValueOrDefault();
				if (Diagnostics.LiveValues.TimeToNextTokenID != null) Diagnostics.LiveValues.TimeToNextTokenID.Value = e.TimeToNextTokenId.GetValueOrDefault();
			});
		}

		private void SubscribedDataSet_PropertyChanged(object sender, PropertyChangedEventArgs e)
		{
			// Only HasWriteError is mirrored into the reader's status, as a model error.
			if (e.PropertyName == nameof(SubscribedDataSetModel.HasWriteError))
			{
				Status.HasModelError = SubscribedDataSet.HasWriteError;
			}
		}


		/// <summary>
		/// Picks the model by runtime configuration type. A mirror yields a mirror model, target
		/// variables yield a variable-writing model, and null yields no model. Any other type,
		/// including a standalone reference, throws BadConfigurationError.
		/// </summary>
		private static SubscribedDataSetModel CreateSubscribedDataSet(string[] fullPath, SubscribedDataSetDataType subscribedDataSet, DataSetMetaDataType dataSetMetaData, IPubSubVariableService variableService)
		{
			if (subscribedDataSet is SubscribedDataSetMirrorDataType dataSetMirror)
			{
				return new SubscribedDataSetMirrorModel(fullPath, dataSetMirror, dataSetMetaData);
			}

			if (subscribedDataSet is TargetVariablesDataType targetVariables)
			{
				return new TargetVariablesModel(variableService, targetVariables, dataSetMetaData);
			}

			if (subscribedDataSet is null)
			{
				return null;
			}

			throw new StatusException(StatusCodes.BadConfigurationError, $"Unknown SubscribedDataType {subscribedDataSet.GetType()}.");
		}

		/// <summary>
		/// Datagram and broker transport settings get their own models. Any other type, or null,
		/// gives no transport model.
		/// </summary>
		private static DataSetReaderTransportModel CreateTransportSettings(DataSetReaderTransportDataType dataSetReaderTransportDataType)
		{
			if (dataSetReaderTransportDataType is DatagramDataSetReaderTransportDataType dataSetReaderTransport)
			{
				return new DatagramDataSetReaderTransportModel(dataSetReaderTransport);
			}

			if (dataSetReaderTransportDataType is BrokerDataSetReaderTransportDataType dataSetReaderBrokerTransport)
			{
				return new BrokerDataSetReaderTransportModel(dataSetReaderBrokerTransport);
			}

			return null;
		}

		/// <summary>
		/// JSON and UADP message settings get their own models. Anything else gives null.
		/// </summary>
		private DataSetReaderMessageModel CreateMessageSettings(DataSetReaderMessageDataType dataSetReaderMessageDataType)
		{
			if (dataSetReaderMessageDataType is JsonDataSetReaderMessageDataType jsonDataSetReaderMessage)
			{
				return new JsonDataSetReaderMessageModel(jsonDataSetReaderMessage);
			}

			if (dataSetReaderMessageDataType is UadpDataSetReaderMessageDataType uadpDataSetReaderMessage)
			{
				return new UadpDataSetReaderMessageModel(uadpDataSetReaderMessage);
			}

			return null;
		}

		/// <summary>
		/// The subscribed data set is written as a standalone reference when linked, otherwise
		/// through the local model's own ToDataType, or as null. Enabled is derived from
		/// Status.IsDisabled, and a null SecurityMode becomes the enum default.
		/// </summary>
		internal virtual DataSetReaderDataType ToDataType(PubSubDataTypeFlags flags)
		{
			SubscribedDataSetDataType subsribedModel;
			if (m_dataSet != null)
			{
				subsribedModel = new StandaloneSubscribedDataSetRefDataType { DataSetName = m_dataSet.Name };
			}
			else if (SubscribedDataSet != null)
			{
				subsribedModel = SubscribedDataSet.ToDataType();
			}
			else
			{
				subsribedModel = null;
			}

			return new DataSetReaderDataType
			{
				DataSetFieldContentMask = DataSetFieldContentMask,
				DataSetMetaData = (DataSetMetaDataType)(DataSetMetaData),
				DataSetReaderProperties = GetDataSetReaderProperties(flags),
				DataSetWriterId = DataSetWriterId,
				Enabled = !Status.IsDisabled,
				HeaderLayoutUri = HeaderLayoutUri,
				KeyFrameCount = KeyFrameCount,
				SecurityKeyServices = (EndpointDescriptionCollection)SecurityKeyServices,
				MessageReceiveTimeout = MessageReceiveTimeout,
				MessageSettings = MessageSettings?.ToDataType(),
				Name = Name,
				PublisherId = new Variant(PublisherId),
				SecurityGroupId = SecurityGroupId,
				SecurityMode = SecurityMode.GetValueOrDefault(),
				SubscribedDataSet = subsribedModel,
				TransportSettings = TransportSettings?.ToDataType(),
				WriterGroupId = WriterGroupId,
			};
		}

		/// <summary>
		/// Persisted roles are added under the persist-only key only when the flag asks for
		/// persist-only data. ExtractDataSetReaderProperties removes that key again when the
		/// configuration is read back.
		/// </summary>
		private KeyValuePairCollection GetDataSetReaderProperties(PubSubDataTypeFlags flags)
		{
			var props = new KeyValuePairCollection(DataSetReaderProperties);
			if ((flags & PubSubDataTypeFlags.IncludePersistOnlyData) != 0)
			{
				props.Add(new KeyValuePair() { Key = s_rolePermissionName, Value = m_roleIds });
			}
			return props;
		}

		/// <summary>
		/// Properties in namespace 0 whose name starts with the persist-only prefix are kept out of
		/// the returned array. Of those, only the role key is read. Its value must be a NodeId
		/// sequence, otherwise propRoles stays empty, and if the key occurs twice the last one
		/// wins.
		/// </summary>
		private static KeyValuePair[] ExtractDataSetReaderProperties(DataSetReaderDataType configuration, out NodeId[] propRoles)
		{
			var props = new List<KeyValuePair>();
			propRoles = Array.Empty<NodeId>();
			if (configuration.DataSetReaderProperties != null)
			{
				foreach (KeyValuePair kv in (List<KeyValuePair>)configuration.DataSetReaderProperties)
				{
					if (kv.Key.NamespaceIndex == 0 && kv.Key.Name.StartsWith("persistonly-"))
					{
						if (kv.Key == s_rolePermissionName)
						{
							if (kv.Value.Value is IEnumerable<NodeId> ids)
							{
								propRoles = ids.ToArray();
							}
						}
					}
					else
					{
						props.Add(kv);
					}
				}
			}

			return props.ToArray();
		}
	}
}
