// Stand-in for the OPC UA SDK's generated model classes of standard types that part 010 does not
// hold (events, state machines, server status and diagnostics, redundancy, history capabilities):
// the properties of each type as the specification names them, copied by the template constructor.
using System;
using System.Collections.Generic;
using NormeTra.UaBase;

namespace NormeTra.UaServer
{
    [UaTypeDefinition(NodeId = 2041, NamespaceUri = Namespaces.OpcUa)]
    public class BaseEventModel : BaseObjectModel
    {
        /// <summary>Writes the event type's own fields into the event; subtypes add theirs.</summary>
        public virtual void UpdateEvent(GenericEvent e)
        {
            e.Set(BrowseNames.ReceiveTime, new Variant(ReceiveTime == DateTime.MinValue ? DateTime.UtcNow : ReceiveTime));
            if (ConditionClassId != null) e.Set("ConditionClassId", new Variant(ConditionClassId));
            if (ConditionClassName != null) e.Set("ConditionClassName", new Variant(ConditionClassName));
        }

        /// <summary>A new event with the model's fields (EventId and Time made new where filter_message asks for it).</summary>
        public virtual GenericEvent CreateEvent(FilterManager manager, bool filter_message)
        {
            if (filter_message) { EventId = Guid.NewGuid().ToByteArray(); Time = DateTime.UtcNow; }
            var e = new GenericEvent(manager);
            e.Initialize(EventId, EventType, SourceNode, SourceName, (EventSeverity)Severity, Message);
            e.Time = Time;
            UpdateEvent(e);
            return e;
        }

        public BaseEventModel() : this(null) { }
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public byte[] EventId { get; set; }
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public NodeId EventType { get; set; }
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public NodeId SourceNode { get; set; }
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public string SourceName { get; set; }
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public DateTime Time { get; set; }
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public DateTime ReceiveTime { get; set; }
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public TimeZoneDataType LocalTime { get; set; }
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public LocalizedText Message { get; set; }
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public ushort Severity { get; set; }
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public NodeId ConditionClassId { get; set; }
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public LocalizedText ConditionClassName { get; set; }
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public NodeId[] ConditionSubClassId { get; set; }
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public LocalizedText[] ConditionSubClassName { get; set; }
        public BaseEventModel(BaseEventModel template, DummyArgument dummy = null) : base(template)
        {
            if (template != null) { EventId = template.EventId; EventType = template.EventType; SourceNode = template.SourceNode; SourceName = template.SourceName; Time = template.Time; ReceiveTime = template.ReceiveTime; LocalTime = template.LocalTime; Message = template.Message; Severity = template.Severity; ConditionClassId = template.ConditionClassId; ConditionClassName = template.ConditionClassName; ConditionSubClassId = template.ConditionSubClassId; ConditionSubClassName = template.ConditionSubClassName; }
        }
    }
    [UaTypeDefinition(NodeId = 2052, NamespaceUri = Namespaces.OpcUa)]
    public class AuditEventModel : BaseEventModel
    {
        public AuditEventModel() : this(null) { }
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public DateTime ActionTimeStamp { get; set; }
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public bool Status { get; set; }
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public string ServerId { get; set; }
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public string ClientAuditEntryId { get; set; }
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public string ClientUserId { get; set; }
        public AuditEventModel(AuditEventModel template, DummyArgument dummy = null) : base(template)
        {
            if (template != null) { ActionTimeStamp = template.ActionTimeStamp; Status = template.Status; ServerId = template.ServerId; ClientAuditEntryId = template.ClientAuditEntryId; ClientUserId = template.ClientUserId; }
        }
    }
    [UaTypeDefinition(NodeId = 2058, NamespaceUri = Namespaces.OpcUa)]
    public class AuditSecurityEventModel : AuditEventModel
    {
        public AuditSecurityEventModel() : this(null) { }
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public StatusCode StatusCodeId { get; set; }
        public AuditSecurityEventModel(AuditSecurityEventModel template, DummyArgument dummy = null) : base(template)
        {
            if (template != null) { StatusCodeId = template.StatusCodeId; }
        }
    }
    [UaTypeDefinition(NodeId = 2059, NamespaceUri = Namespaces.OpcUa)]
    public class AuditChannelEventModel : AuditSecurityEventModel
    {
        public AuditChannelEventModel() : this(null) { }
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public string SecureChannelId { get; set; }
        public AuditChannelEventModel(AuditChannelEventModel template, DummyArgument dummy = null) : base(template)
        {
            if (template != null) { SecureChannelId = template.SecureChannelId; }
        }
    }
    [UaTypeDefinition(NodeId = 2060, NamespaceUri = Namespaces.OpcUa)]
    public class AuditOpenSecureChannelEventModel : AuditChannelEventModel
    {
        public AuditOpenSecureChannelEventModel() : this(null) { }
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public byte[] ClientCertificate { get; set; }
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public string ClientCertificateThumbprint { get; set; }
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public int RequestType { get; set; }
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public string SecurityPolicyUri { get; set; }
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public MessageSecurityMode SecurityMode { get; set; }
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public double RequestedLifetime { get; set; }
        public AuditOpenSecureChannelEventModel(AuditOpenSecureChannelEventModel template, DummyArgument dummy = null) : base(template)
        {
            if (template != null) { ClientCertificate = template.ClientCertificate; ClientCertificateThumbprint = template.ClientCertificateThumbprint; RequestType = template.RequestType; SecurityPolicyUri = template.SecurityPolicyUri; SecurityMode = template.SecurityMode; RequestedLifetime = template.RequestedLifetime; }
        }
    }
    [UaTypeDefinition(NodeId = 2299, NamespaceUri = Namespaces.OpcUa)]
    public class StateMachineModel : BaseObjectModel
    {
        public StateMachineModel() : this(null) { }
        public StateMachineModel(StateMachineModel template, DummyArgument dummy = null) : base(template)
        {
        }
    }
    [UaTypeDefinition(NodeId = 2771, NamespaceUri = Namespaces.OpcUa)]
    public class FiniteStateMachineModel : StateMachineModel
    {
        public FiniteStateMachineModel() : this(null) { }
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public FiniteStateVariableModel CurrentState { get; set; }
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public FiniteTransitionVariableModel LastTransition { get; set; }
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public NodeId[] AvailableStates { get; set; }
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public NodeId[] AvailableTransitions { get; set; }
        public FiniteStateMachineModel(FiniteStateMachineModel template, DummyArgument dummy = null) : base(template)
        {
            if (template != null) { CurrentState = template.CurrentState; LastTransition = template.LastTransition; AvailableStates = template.AvailableStates; AvailableTransitions = template.AvailableTransitions; }
        }
    }
    [UaTypeDefinition(NodeId = 2033, NamespaceUri = Namespaces.OpcUa)]
    public class VendorServerInfoModel : BaseObjectModel
    {
        public VendorServerInfoModel() : this(null) { }
        public VendorServerInfoModel(VendorServerInfoModel template, DummyArgument dummy = null) : base(template)
        {
        }
    }
    [UaTypeDefinition(NodeId = 2034, NamespaceUri = Namespaces.OpcUa)]
    public class ServerRedundancyModel : BaseObjectModel
    {
        public ServerRedundancyModel() : this(null) { }
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public RedundancySupport RedundancySupport { get; set; }
        public ServerRedundancyModel(ServerRedundancyModel template, DummyArgument dummy = null) : base(template)
        {
            if (template != null) { RedundancySupport = template.RedundancySupport; }
        }
    }
    [UaTypeDefinition(NodeId = 32411, NamespaceUri = Namespaces.OpcUa)]
    public class NonTransparentBackupRedundancyModel : ServerRedundancyModel
    {
        public NonTransparentBackupRedundancyModel() : this(null) { }
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public RedundantServerDataType[] RedundantServerArray { get; set; }
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public RedundantServerMode Mode { get; set; }
        public NonTransparentBackupRedundancyModel(NonTransparentBackupRedundancyModel template, DummyArgument dummy = null) : base(template)
        {
            if (template != null) { RedundantServerArray = template.RedundantServerArray; Mode = template.Mode; }
        }
    }
    [UaTypeDefinition(NodeId = 2026, NamespaceUri = Namespaces.OpcUa)]
    public class SessionsDiagnosticsSummaryModel : BaseObjectModel
    {
        public SessionsDiagnosticsSummaryModel() : this(null) { }
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public SessionDiagnosticsDataType[] SessionDiagnosticsArray { get; set; }
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public SessionSecurityDiagnosticsDataType[] SessionSecurityDiagnosticsArray { get; set; }
        public SessionsDiagnosticsSummaryModel(SessionsDiagnosticsSummaryModel template, DummyArgument dummy = null) : base(template)
        {
            if (template != null) { SessionDiagnosticsArray = template.SessionDiagnosticsArray; SessionSecurityDiagnosticsArray = template.SessionSecurityDiagnosticsArray; }
        }
    }
    [UaTypeDefinition(NodeId = 2330, NamespaceUri = Namespaces.OpcUa)]
    public class HistoryServerCapabilitiesModel : BaseObjectModel
    {
        public HistoryServerCapabilitiesModel() : this(null) { }
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public bool AccessHistoryDataCapability { get; set; }
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public bool AccessHistoryEventsCapability { get; set; }
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public uint MaxReturnDataValues { get; set; }
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public uint MaxReturnEventValues { get; set; }
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public bool InsertDataCapability { get; set; }
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public bool ReplaceDataCapability { get; set; }
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public bool UpdateDataCapability { get; set; }
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public bool DeleteRawCapability { get; set; }
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public bool DeleteAtTimeCapability { get; set; }
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public bool InsertEventCapability { get; set; }
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public bool ReplaceEventCapability { get; set; }
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public bool UpdateEventCapability { get; set; }
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public bool DeleteEventCapability { get; set; }
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public bool InsertAnnotationCapability { get; set; }
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public bool ServerTimestampSupported { get; set; }
        public HistoryServerCapabilitiesModel(HistoryServerCapabilitiesModel template, DummyArgument dummy = null) : base(template)
        {
            if (template != null) { AccessHistoryDataCapability = template.AccessHistoryDataCapability; AccessHistoryEventsCapability = template.AccessHistoryEventsCapability; MaxReturnDataValues = template.MaxReturnDataValues; MaxReturnEventValues = template.MaxReturnEventValues; InsertDataCapability = template.InsertDataCapability; ReplaceDataCapability = template.ReplaceDataCapability; UpdateDataCapability = template.UpdateDataCapability; DeleteRawCapability = template.DeleteRawCapability; DeleteAtTimeCapability = template.DeleteAtTimeCapability; InsertEventCapability = template.InsertEventCapability; ReplaceEventCapability = template.ReplaceEventCapability; UpdateEventCapability = template.UpdateEventCapability; DeleteEventCapability = template.DeleteEventCapability; InsertAnnotationCapability = template.InsertAnnotationCapability; ServerTimestampSupported = template.ServerTimestampSupported; }
        }
    }
    [UaTypeDefinition(NodeId = 17721, NamespaceUri = Namespaces.OpcUa)]
    public class ConnectionTransportModel : BaseObjectModel
    {
        internal virtual StatusCode Update(ConnectionTransportDataType transportSettings) => StatusCodes.Good;
        internal virtual ConnectionTransportDataType ToDataType() => new ConnectionTransportDataType();
        public ConnectionTransportModel() : this(null) { }
        public ConnectionTransportModel(ConnectionTransportModel template, DummyArgument dummy = null) : base(template)
        {
        }
    }
    [UaTypeDefinition(NodeId = 17998, NamespaceUri = Namespaces.OpcUa)]
    public class WriterGroupMessageModel : BaseObjectModel
    {
        internal virtual StatusCode Update(WriterGroupMessageDataType messageSettings) => StatusCodes.Good;
        internal virtual WriterGroupMessageDataType ToDataType() => new WriterGroupMessageDataType();
        public WriterGroupMessageModel() : this(null) { }
        public WriterGroupMessageModel(WriterGroupMessageModel template, DummyArgument dummy = null) : base(template)
        {
        }
    }
    [UaTypeDefinition(NodeId = 2755, NamespaceUri = Namespaces.OpcUa)]
    public class StateVariableModel : BaseDataVariableModel<LocalizedText>
    {
        public StateVariableModel() : this(null) { }
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public object Id { get; set; }
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public QualifiedName Name { get; set; }
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public uint? Number { get; set; }
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public LocalizedText EffectiveDisplayName { get; set; }
        public StateVariableModel(StateVariableModel template, DummyArgument dummy = null) : base(template)
        {
            if (template != null) { Id = template.Id; Name = template.Name; Number = template.Number; EffectiveDisplayName = template.EffectiveDisplayName; }
        }
    }
    [UaTypeDefinition(NodeId = 2760, NamespaceUri = Namespaces.OpcUa)]
    public class FiniteStateVariableModel : StateVariableModel
    {
        public FiniteStateVariableModel() : this(null) { }
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public NodeId Id { get; set; }
        public FiniteStateVariableModel(FiniteStateVariableModel template, DummyArgument dummy = null) : base(template)
        {
            if (template != null) { Id = template.Id; }
        }
    }
    [UaTypeDefinition(NodeId = 2762, NamespaceUri = Namespaces.OpcUa)]
    public class TransitionVariableModel : BaseDataVariableModel<LocalizedText>
    {
        public TransitionVariableModel() : this(null) { }
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public object Id { get; set; }
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public QualifiedName Name { get; set; }
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public uint? Number { get; set; }
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public DateTime? TransitionTime { get; set; }
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public DateTime? EffectiveTransitionTime { get; set; }
        public TransitionVariableModel(TransitionVariableModel template, DummyArgument dummy = null) : base(template)
        {
            if (template != null) { Id = template.Id; Name = template.Name; Number = template.Number; TransitionTime = template.TransitionTime; EffectiveTransitionTime = template.EffectiveTransitionTime; }
        }
    }
    [UaTypeDefinition(NodeId = 2767, NamespaceUri = Namespaces.OpcUa)]
    public class FiniteTransitionVariableModel : TransitionVariableModel
    {
        public FiniteTransitionVariableModel() : this(null) { }
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public NodeId Id { get; set; }
        public FiniteTransitionVariableModel(FiniteTransitionVariableModel template, DummyArgument dummy = null) : base(template)
        {
            if (template != null) { Id = template.Id; }
        }
    }
    [UaTypeDefinition(NodeId = 2138, NamespaceUri = Namespaces.OpcUa)]
    public class ServerStatusModel : BaseDataVariableModel<ServerStatusDataType>
    {
        public ServerStatusModel() : this(null) { }
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public DateTime StartTime { get; set; }
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public DateTime CurrentTime { get; set; }
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public ServerState State { get; set; }
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public BuildInfo BuildInfo { get; set; }
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public uint SecondsTillShutdown { get; set; }
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public LocalizedText ShutdownReason { get; set; }
        public ServerStatusModel(ServerStatusModel template, DummyArgument dummy = null) : base(template)
        {
            if (template != null) { StartTime = template.StartTime; CurrentTime = template.CurrentTime; State = template.State; BuildInfo = template.BuildInfo; SecondsTillShutdown = template.SecondsTillShutdown; ShutdownReason = template.ShutdownReason; }
            if (BuildInfo == null) BuildInfo = new BuildInfo();
        }
    }
    [UaTypeDefinition(NodeId = 2150, NamespaceUri = Namespaces.OpcUa)]
    public class ServerDiagnosticsSummaryModel : BaseDataVariableModel<ServerDiagnosticsSummaryDataType>
    {
        public ServerDiagnosticsSummaryModel() : this(null) { }
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public uint ServerViewCount { get; set; }
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public uint CurrentSessionCount { get; set; }
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public uint CumulatedSessionCount { get; set; }
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public uint SecurityRejectedSessionCount { get; set; }
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public uint RejectedSessionCount { get; set; }
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public uint SessionTimeoutCount { get; set; }
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public uint SessionAbortCount { get; set; }
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public uint CurrentSubscriptionCount { get; set; }
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public uint CumulatedSubscriptionCount { get; set; }
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public uint PublishingIntervalCount { get; set; }
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public uint SecurityRejectedRequestsCount { get; set; }
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public uint RejectedRequestsCount { get; set; }
        public ServerDiagnosticsSummaryModel(ServerDiagnosticsSummaryModel template, DummyArgument dummy = null) : base(template)
        {
            if (template != null) { ServerViewCount = template.ServerViewCount; CurrentSessionCount = template.CurrentSessionCount; CumulatedSessionCount = template.CumulatedSessionCount; SecurityRejectedSessionCount = template.SecurityRejectedSessionCount; RejectedSessionCount = template.RejectedSessionCount; SessionTimeoutCount = template.SessionTimeoutCount; SessionAbortCount = template.SessionAbortCount; CurrentSubscriptionCount = template.CurrentSubscriptionCount; CumulatedSubscriptionCount = template.CumulatedSubscriptionCount; PublishingIntervalCount = template.PublishingIntervalCount; SecurityRejectedRequestsCount = template.SecurityRejectedRequestsCount; RejectedRequestsCount = template.RejectedRequestsCount; }
        }
    }
    [UaTypeDefinition(NodeId = 17277, NamespaceUri = Namespaces.OpcUa)]
    public class AlarmRateVariableModel : BaseDataVariableModel<double>
    {
        public AlarmRateVariableModel() : this(null) { }
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public ushort Rate { get; set; }
        public AlarmRateVariableModel(AlarmRateVariableModel template, DummyArgument dummy = null) : base(template)
        {
            if (template != null) { Rate = template.Rate; }
        }
    }
    [UaTypeDefinition(NodeId = 15383, NamespaceUri = Namespaces.OpcUa)]
    public class ProgramDiagnostic2Model : BaseDataVariableModel<ProgramDiagnostic2DataType>
    {
        public ProgramDiagnostic2Model() : this(null) { }
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public NodeId CreateSessionId { get; set; }
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public string CreateClientName { get; set; }
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public DateTime InvocationCreationTime { get; set; }
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public DateTime LastTransitionTime { get; set; }
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public string LastMethodCall { get; set; }
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public NodeId LastMethodSessionId { get; set; }
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public DateTime LastMethodCallTime { get; set; }
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public StatusCode LastMethodReturnStatus { get; set; }
        public ProgramDiagnostic2Model(ProgramDiagnostic2Model template, DummyArgument dummy = null) : base(template)
        {
            if (template != null) { CreateSessionId = template.CreateSessionId; CreateClientName = template.CreateClientName; InvocationCreationTime = template.InvocationCreationTime; LastTransitionTime = template.LastTransitionTime; LastMethodCall = template.LastMethodCall; LastMethodSessionId = template.LastMethodSessionId; LastMethodCallTime = template.LastMethodCallTime; LastMethodReturnStatus = template.LastMethodReturnStatus; }
        }
    }
    [UaTypeDefinition(NodeId = 15318, NamespaceUri = Namespaces.OpcUa)]
    public class BaseAnalogModel : BaseDataVariableModel
    {
        public BaseAnalogModel() : this(null) { }
        public BaseAnalogModel(BaseAnalogModel template, DummyArgument dummy = null) : base(template)
        {
            if (template != null) { EURange = template.EURange; InstrumentRange = template.InstrumentRange; EngineeringUnits = template.EngineeringUnits; }
        }
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)] public NormeTra.UaBase.Range EURange { get; set; }
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)] public NormeTra.UaBase.Range InstrumentRange { get; set; }
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)] public EUInformation EngineeringUnits { get; set; }
    }

    [UaTypeDefinition(NodeId = 2368, NamespaceUri = Namespaces.OpcUa)]
    public class AnalogItemModel : BaseAnalogModel
    {
        public AnalogItemModel() : this(null) { }
        public AnalogItemModel(AnalogItemModel template, DummyArgument dummy = null) : base(template) { }
    }

    [UaTypeDefinition(NodeId = 17497, NamespaceUri = Namespaces.OpcUa)]
    public class AnalogUnitModel : BaseAnalogModel
    {
        public AnalogUnitModel() : this(null) { }
        public AnalogUnitModel(AnalogUnitModel template, DummyArgument dummy = null) : base(template) { }
    }

    public class SelectionListModel<T> : BaseDataVariableModel<T>
    {
        public SelectionListModel() : this(null) { }
        public SelectionListModel(SelectionListModel<T> template, DummyArgument dummy = null) : base(template) { if (template != null) { Selections = template.Selections; SelectionDescriptions = template.SelectionDescriptions; RestrictToList = template.RestrictToList; } }
        public T[] Selections { get; set; }
        public LocalizedText[] SelectionDescriptions { get; set; }
        public bool RestrictToList { get; set; }
    }
}
namespace NormeTra.UaBase
{
    public class Range : ICloneable { public double Low { get; set; } public double High { get; set; } public object Clone() => MemberwiseClone(); }
    public class EUInformation { public string NamespaceUri { get; set; } public int UnitId { get; set; } public LocalizedText DisplayName { get; set; } public LocalizedText Description { get; set; } }
    public enum RedundantServerMode { PrimaryWithBackup = 0, PrimaryOnly = 1, BackupReady = 2, BackupNotReady = 3 }
    public class RedundantServerDataType { public string ServerId { get; set; } public byte ServiceLevel { get; set; } public ServerState ServerState { get; set; } }
    public class SessionSecurityDiagnosticsDataType : ICloneable { public object Clone() => MemberwiseClone(); public NodeId SessionId { get; set; } public string ClientUserIdOfSession { get; set; } public string[] ClientUserIdHistory { get; set; } public string AuthenticationMechanism { get; set; } public string Encoding { get; set; } public string TransportProtocol { get; set; } public MessageSecurityMode SecurityMode { get; set; } public string SecurityPolicyUri { get; set; } public byte[] ClientCertificate { get; set; } }
    public class BuildInfo { public string ProductUri { get; set; } public string ManufacturerName { get; set; } public string ProductName { get; set; } public string SoftwareVersion { get; set; } public string BuildNumber { get; set; } public DateTime BuildDate { get; set; } }
    public class ServerStatusDataType { public DateTime StartTime { get; set; } public DateTime CurrentTime { get; set; } public ServerState State { get; set; } public BuildInfo BuildInfo { get; set; } = new BuildInfo(); public uint SecondsTillShutdown { get; set; } public LocalizedText ShutdownReason { get; set; } }
    public class ProgramDiagnostic2DataType { public NodeId CreateSessionId { get; set; } public string CreateClientName { get; set; } public DateTime InvocationCreationTime { get; set; } public DateTime LastTransitionTime { get; set; } public string LastMethodCall { get; set; } public NodeId LastMethodSessionId { get; set; } public DateTime LastMethodCallTime { get; set; } public StatusCode LastMethodReturnStatus { get; set; } }
}

namespace NormeTra.UaServer
{
    /// <summary>Session diagnostics object: hands out copies of a session's diagnostics records.</summary>
    public static class SessionDiagnosticsObjectModel
    {
        public static SessionDiagnosticsDataType GetSessionDiagnostics(SessionDiagnosticsDataType source) => source == null ? null : (SessionDiagnosticsDataType)source.Clone();
        public static SessionSecurityDiagnosticsDataType GetSessionSecurityDiagnostics(SessionSecurityDiagnosticsDataType source) => source == null ? null : (SessionSecurityDiagnosticsDataType)source.Clone();
    }

    /// <summary>Subscription diagnostics: hands out a copy of a subscription's diagnostics record.</summary>
    public static class SubscriptionDiagnosticsModel
    {
        public static SubscriptionDiagnosticsDataType GetSubscriptionDiagnostics(SubscriptionDiagnosticsDataType source) => source == null ? null : (SubscriptionDiagnosticsDataType)source.Clone();
    }
}
