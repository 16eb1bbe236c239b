// Stand-in for the OPC UA SDK base's generated service types (request/response headers, the
// View, Attribute, Method, History, NodeManagement, Query and Discovery structures and enums).
// Fields as the OPC UA specification names them; plain data holders, as in the SDK.
using System;
using System.Collections.Generic;
using System.Xml;

namespace NormeTra.UaBase
{
    /// <summary>
    /// Plain data holders for OPC UA service requests and results, standing in for the SDK's
    /// generated types, so their code proves nothing about the real classes. Most collection
    /// properties start as new, empty instances, but StructureField.ArrayDimensions starts null.
    /// ApplicationDescription.Clone and EndpointDescription.Clone put new collection objects, built
    /// from the source's, on the clone, while the other fields come from MemberwiseClone.
    /// BrowseDescription.ApplyResultMask blanks the reference fields its mask leaves out.
    /// HistoryReadDetails picks a type id from the subclass name and checks each subclass's time
    /// fields against DateTime.MinValue.
    /// </summary>
    public enum MessageSecurityMode { Invalid = 0, None = 1, Sign = 2, SignAndEncrypt = 3 }
    public enum UserTokenType { Anonymous = 0, UserName = 1, Certificate = 2, IssuedToken = 3 }
    public enum ApplicationType { Server = 0, Client = 1, ClientAndServer = 2, DiscoveryServer = 3 }
    public enum TimestampsToReturn { Source = 0, Server = 1, Both = 2, Neither = 3, Invalid = 4 }
    [Flags] public enum NodeClass { Unspecified = 0, Object = 1, Variable = 2, Method = 4, ObjectType = 8, VariableType = 16, ReferenceType = 32, DataType = 64, View = 128 }
    [Flags] public enum BrowseResultMask { None = 0, ReferenceTypeId = 1, ReferenceType = 1, IsForward = 2, NodeClass = 4, BrowseName = 8, DisplayName = 16, TypeDefinition = 32, All = 63, ReferenceTypeInfo = 3, TargetInfo = 60 }
    public enum ServerState { Running = 0, Failed = 1, NoConfiguration = 2, Suspended = 3, Shutdown = 4, Test = 5, CommunicationFault = 6, Unknown = 7 }
    public enum MonitoringMode { Disabled = 0, Sampling = 1, Reporting = 2 }
    public enum DataChangeTrigger { Status = 0, StatusValue = 1, StatusValueTimestamp = 2 }
    public enum DeadbandType { None = 0, Absolute = 1, Percent = 2 }
    public enum FilterOperator { Equals = 0, IsNull = 1, GreaterThan = 2, LessThan = 3, GreaterThanOrEqual = 4, LessThanOrEqual = 5, Like = 6, Not = 7, Between = 8, InList = 9, And = 10, Or = 11, Cast = 12, InView = 13, OfType = 14, RelatedTo = 15, BitwiseAnd = 16, BitwiseOr = 17 }
    public enum StructureType { Structure = 0, StructureWithOptionalFields = 1, Union = 2, StructureWithSubtypedValues = 3, UnionWithSubtypedValues = 4 }
    [Flags] public enum DiagnosticsMasks { None = 0, ServiceSymbolicId = 1, ServiceLocalizedText = 2, ServiceAdditionalInfo = 4, ServiceInnerStatusCode = 8, ServiceInnerDiagnostics = 16, OperationSymbolicId = 32, OperationLocalizedText = 64, OperationAdditionalInfo = 128, OperationInnerStatusCode = 256, OperationInnerDiagnostics = 512, All = 1023, ServiceAll = 31, OperationAll = 992 }

    public class RequestHeader
    {
        public NodeId AuthenticationToken { get; set; } = NodeId.Null;
        public DateTime Timestamp { get; set; }
        public uint RequestHandle { get; set; }
        public uint ReturnDiagnostics { get; set; }
        public string AuditEntryId { get; set; }
        public uint TimeoutHint { get; set; }
        public ExtensionObject AdditionalHeader { get; set; }
    }

    public class ResponseHeader
    {
        public DateTime Timestamp { get; set; } = DateTime.UtcNow;
        public uint RequestHandle { get; set; }
        public StatusCode ServiceResult { get; set; }
        public DiagnosticInfo ServiceDiagnostics { get; set; }
        public StringCollection StringTable { get; set; } = new StringCollection();
        public ExtensionObject AdditionalHeader { get; set; }
    }

    public class ApplicationDescription : ICloneable
    {
        public string ApplicationUri { get; set; }
        public string ProductUri { get; set; }
        public LocalizedText ApplicationName { get; set; }
        public ApplicationType ApplicationType { get; set; }
        public string GatewayServerUri { get; set; }
        public string DiscoveryProfileUri { get; set; }
        public StringCollection DiscoveryUrls { get; set; } = new StringCollection();
        public object Clone() { var c = (ApplicationDescription)MemberwiseClone(); c.DiscoveryUrls = new StringCollection(DiscoveryUrls ?? new StringCollection()); return c; }
    }

    public class UserTokenPolicy
    {
        public object Clone() => MemberwiseClone();
        public UserTokenPolicy() { }
        public UserTokenPolicy(UserTokenType tokenType) { TokenType = tokenType; PolicyId = tokenType.ToString(); }
        public string PolicyId { get; set; }
        public UserTokenType TokenType { get; set; }
        public string IssuedTokenType { get; set; }
        public string IssuerEndpointUrl { get; set; }
        public string SecurityPolicyUri { get; set; }
    }

    public class EndpointDescription : ICloneable
    {
        public object UserData { get; set; }
        public string EndpointUrl { get; set; }
        public ApplicationDescription Server { get; set; } = new ApplicationDescription();
        public byte[] ServerCertificate { get; set; }
        public MessageSecurityMode SecurityMode { get; set; } = MessageSecurityMode.None;
        public string SecurityPolicyUri { get; set; }
        public UserTokenPolicyCollection UserIdentityTokens { get; set; } = new UserTokenPolicyCollection();
        public string TransportProfileUri { get; set; }
        public byte SecurityLevel { get; set; }
        public object Clone()
        {
            var c = (EndpointDescription)MemberwiseClone();
            c.Server = (ApplicationDescription)Server?.Clone();
            c.UserIdentityTokens = new UserTokenPolicyCollection(UserIdentityTokens ?? new UserTokenPolicyCollection());
            return c;
        }
        public override string ToString() => EndpointUrl + " [" + SecurityMode + ", " + SecurityPolicyUri + "]";
    }


    public class SignatureData { public string Algorithm { get; set; } public byte[] Signature { get; set; } }
    public class SignedSoftwareCertificate { public byte[] CertificateData { get; set; } public byte[] Signature { get; set; } }

    public class ViewDescription { public NodeId ViewId { get; set; } = NodeId.Null; public DateTime Timestamp { get; set; } public uint ViewVersion { get; set; } }

    public class BrowseDescription
    {
        public NodeId NodeId { get; set; }
        public BrowseDirection BrowseDirection { get; set; }
        public NodeId ReferenceTypeId { get; set; }
        public bool IncludeSubtypes { get; set; }
        public uint NodeClassMask { get; set; }
        public uint ResultMask { get; set; }
        public object UserData { get; set; }

        /// <summary>Clears the fields of the reference that the result mask does not ask for.</summary>
        public void ApplyResultMask(ReferenceDescription reference)
        {
            if (reference == null) return;
            var mask = (BrowseResultMask)ResultMask;
            if ((mask & BrowseResultMask.ReferenceTypeId) == 0) reference.ReferenceTypeId = null;
            if ((mask & BrowseResultMask.NodeClass) == 0) reference.NodeClass = NodeClass.Unspecified;
            if ((mask & BrowseResultMask.BrowseName) == 0) reference.BrowseName = null;
            if ((mask & BrowseResultMask.DisplayName) == 0) reference.DisplayName = null;
            if ((mask & BrowseResultMask.TypeDefinition) == 0) reference.TypeDefinition = null;
        }
    }

    public class ReferenceDescription
    {
        public NodeId ReferenceTypeId { get; set; }
        public bool IsForward { get; set; }
        public ExpandedNodeId NodeId { get; set; }
        public QualifiedName BrowseName { get; set; }
        public LocalizedText DisplayName { get; set; }
        public NodeClass NodeClass { get; set; }
        public ExpandedNodeId TypeDefinition { get; set; }
        /// <summary>The data type of this structure (ReferenceDescription, i=518).</summary>
        public ExpandedNodeId TypeId => new ExpandedNodeId(518u);
        public override string ToString() => DisplayName?.Text ?? BrowseName?.Name ?? NodeId?.ToString();
    }

    public class BrowseResult
    {
        public StatusCode StatusCode { get; set; }
        public byte[] ContinuationPoint { get; set; }
        public ReferenceDescriptionCollection References { get; set; } = new ReferenceDescriptionCollection();
    }

    public class RelativePathElement { public NodeId ReferenceTypeId { get; set; } public bool IsInverse { get; set; } public bool IncludeSubtypes { get; set; } public QualifiedName TargetName { get; set; } }
    public class RelativePath { public RelativePathElementCollection Elements { get; set; } = new RelativePathElementCollection(); }
    public class BrowsePath { public NodeId StartingNode { get; set; } public RelativePath RelativePath { get; set; } = new RelativePath(); public object UserData { get; set; } }
    public class BrowsePathTarget { public ExpandedNodeId TargetId { get; set; } public uint RemainingPathIndex { get; set; } }
    public class BrowsePathResult { public StatusCode StatusCode { get; set; } public BrowsePathTargetCollection Targets { get; set; } = new BrowsePathTargetCollection(); }

    public class ReadValueId
    {
        public NodeId NodeId { get; set; }
        public uint AttributeId { get; set; } = Attributes.Value;
        public string IndexRange { get; set; }
        public QualifiedName DataEncoding { get; set; }
        public object UserData { get; set; }
    }

    public class WriteValue
    {
        public NodeId NodeId { get; set; }
        public uint AttributeId { get; set; } = Attributes.Value;
        public string IndexRange { get; set; }
        public DataValue Value { get; set; } = new DataValue();
        public object UserData { get; set; }
    }

    public class CallMethodRequest
    {
        public NodeId ObjectId { get; set; }
        public NodeId MethodId { get; set; }
        public VariantCollection InputArguments { get; set; } = new VariantCollection();
        public object UserData { get; set; }
    }

    public class CallMethodResult
    {
        public StatusCode StatusCode { get; set; }
        public StatusCodeCollection InputArgumentResults { get; set; } = new StatusCodeCollection();
        public DiagnosticInfoCollection InputArgumentDiagnosticInfos { get; set; } = new DiagnosticInfoCollection();
        public VariantCollection OutputArguments { get; set; } = new VariantCollection();
    }

    // History
    public class HistoryReadValueId { public NodeId NodeId { get; set; } public string IndexRange { get; set; } public QualifiedName DataEncoding { get; set; } public byte[] ContinuationPoint { get; set; } public object UserData { get; set; } }
    public class HistoryReadDetails
    {
        /// <summary>The type the details are encoded as.</summary>
        public virtual ExpandedNodeId TypeId => new ExpandedNodeId(new NodeId(GetType().Name switch { "ReadEventDetails" => 644u, "ReadRawModifiedDetails" => 647u, "ReadProcessedDetails" => 650u, "ReadAtTimeDetails" => 653u, _ => 0u }));
        /// <summary>Whether the details ask for a range the server can read (a start or end time, or times, given).</summary>
        public virtual bool IsValid()
        {
            switch (this)
            {
                case ReadRawModifiedDetails r: return r.StartTime != DateTime.MinValue || r.EndTime != DateTime.MinValue;
                case ReadProcessedDetails p: return p.StartTime != DateTime.MinValue && p.EndTime != DateTime.MinValue;
                case ReadAtTimeDetails a: return a.ReqTimes != null && a.ReqTimes.Count > 0;
                case ReadEventDetails e: return e.StartTime != DateTime.MinValue || e.EndTime != DateTime.MinValue;
            }
            return true;
        }
    }
    public class ReadRawModifiedDetails : HistoryReadDetails { public bool IsReadModified { get; set; } public DateTime StartTime { get; set; } public DateTime EndTime { get; set; } public uint NumValuesPerNode { get; set; } public bool ReturnBounds { get; set; } }
    public class ReadProcessedDetails : HistoryReadDetails { public ICloneable AggregateConfiguration { get; set; } public DateTime StartTime { get; set; } public DateTime EndTime { get; set; } public double ProcessingInterval { get; set; } public NodeIdCollection AggregateType { get; set; } = new NodeIdCollection(); }
    public class ReadAtTimeDetails : HistoryReadDetails { public DateTimeCollection ReqTimes { get; set; } = new DateTimeCollection(); public bool UseSimpleBounds { get; set; } }
    public class ReadEventDetails : HistoryReadDetails { public uint NumValuesPerNode { get; set; } public DateTime StartTime { get; set; } public DateTime EndTime { get; set; } public EventFilter Filter { get; set; } }
    public class HistoryUpdateDetails { public NodeId NodeId { get; set; } public object UserData { get; set; } }
    public enum PerformUpdateType { Insert = 1, Replace = 2, Update = 3, Remove = 4 }
    public class UpdateDataDetails : HistoryUpdateDetails { public PerformUpdateType PerformInsertReplace { get; set; } public DataValueCollection UpdateValues { get; set; } = new DataValueCollection(); }
    public class UpdateStructureDataDetails : HistoryUpdateDetails { public PerformUpdateType PerformInsertReplace { get; set; } public DataValueCollection UpdateValues { get; set; } = new DataValueCollection(); }
    public class UpdateEventDetails : HistoryUpdateDetails { public PerformUpdateType PerformInsertReplace { get; set; } public EventFilter Filter { get; set; } }
    public class DeleteRawModifiedDetails : HistoryUpdateDetails { public bool IsDeleteModified { get; set; } public DateTime StartTime { get; set; } public DateTime EndTime { get; set; } }
    public class DeleteAtTimeDetails : HistoryUpdateDetails { public DateTimeCollection ReqTimes { get; set; } = new DateTimeCollection(); }
    public class DeleteEventDetails : HistoryUpdateDetails { public ByteStringCollection EventIds { get; set; } = new ByteStringCollection(); }

    // Node management
    public class AddNodesItem { public ExpandedNodeId ParentNodeId { get; set; } public NodeId ReferenceTypeId { get; set; } public ExpandedNodeId RequestedNewNodeId { get; set; } public QualifiedName BrowseName { get; set; } public NodeClass NodeClass { get; set; } public ExtensionObject NodeAttributes { get; set; } public ExpandedNodeId TypeDefinition { get; set; } }
    public class AddNodesResult { public StatusCode StatusCode { get; set; } public NodeId AddedNodeId { get; set; } }
    public class AddReferencesItem { public NodeId SourceNodeId { get; set; } public NodeId ReferenceTypeId { get; set; } public bool IsForward { get; set; } public string TargetServerUri { get; set; } public ExpandedNodeId TargetNodeId { get; set; } public NodeClass TargetNodeClass { get; set; } }
    public class DeleteNodesItem { public NodeId NodeId { get; set; } public bool DeleteTargetReferences { get; set; } }
    public class DeleteReferencesItem { public NodeId SourceNodeId { get; set; } public NodeId ReferenceTypeId { get; set; } public bool IsForward { get; set; } public ExpandedNodeId TargetNodeId { get; set; } public bool DeleteBidirectional { get; set; } }

    // Subscriptions
    public class TransferResult { public StatusCode StatusCode { get; set; } public UInt32Collection AvailableSequenceNumbers { get; set; } = new UInt32Collection(); }
    public class MonitoringFilter { }
    public class SimpleAttributeOperand { public NodeId TypeDefinitionId { get; set; } = ObjectTypeIds.BaseEventType; public QualifiedNameCollection BrowsePath { get; set; } = new QualifiedNameCollection(); public uint AttributeId { get; set; } = Attributes.Value; public string IndexRange { get; set; } }
    public class ContentFilterElement { public FilterOperator FilterOperator { get; set; } public ExtensionObjectCollection FilterOperands { get; set; } = new ExtensionObjectCollection(); }
    public class ContentFilter : ICloneable { public object Clone() => new ContentFilter { Elements = (ContentFilterElementCollection)Elements?.Clone() }; public ContentFilterElementCollection Elements { get; set; } = new ContentFilterElementCollection(); }
    public class EventFilter : MonitoringFilter { public SimpleAttributeOperandCollection SelectClauses { get; set; } = new SimpleAttributeOperandCollection(); public ContentFilter WhereClause { get; set; } = new ContentFilter(); }
    public class MonitoringFilterResult { }
    public class ContentFilterElementResult { public StatusCode StatusCode { get; set; } public StatusCodeCollection OperandStatusCodes { get; set; } = new StatusCodeCollection(); public DiagnosticInfoCollection OperandDiagnosticInfos { get; set; } = new DiagnosticInfoCollection(); }
    public class ContentFilterResult { public ContentFilterElementResultCollection ElementResults { get; set; } = new ContentFilterElementResultCollection(); public DiagnosticInfoCollection ElementDiagnosticInfos { get; set; } = new DiagnosticInfoCollection(); }
    public class EventFilterResult : MonitoringFilterResult { public StatusCodeCollection SelectClauseResults { get; set; } = new StatusCodeCollection(); public DiagnosticInfoCollection SelectClauseDiagnosticInfos { get; set; } = new DiagnosticInfoCollection(); public ContentFilterResult WhereClauseResult { get; set; } = new ContentFilterResult(); }

    // Query
    public class QueryDataSet { public ExpandedNodeId NodeId { get; set; } public ExpandedNodeId TypeDefinitionNode { get; set; } public VariantCollection Values { get; set; } = new VariantCollection(); }
    public class ParsingResult { public StatusCode StatusCode { get; set; } public StatusCodeCollection DataStatusCodes { get; set; } = new StatusCodeCollection(); public DiagnosticInfoCollection DataDiagnosticInfos { get; set; } = new DiagnosticInfoCollection(); }
    public class NodeTypeDescription { public ExpandedNodeId TypeDefinitionNode { get; set; } public bool IncludeSubTypes { get; set; } }

    // Data type definitions
    public class DataTypeDefinition { }
    public class StructureField { public string Name { get; set; } public LocalizedText Description { get; set; } public NodeId DataType { get; set; } public int ValueRank { get; set; } = ValueRanks.Scalar; public UInt32Collection ArrayDimensions { get; set; } public uint MaxStringLength { get; set; } public bool IsOptional { get; set; } }
    public class StructureDefinition : DataTypeDefinition { public NodeId DefaultEncodingId { get; set; } public NodeId BaseDataType { get; set; } public StructureType StructureType { get; set; } public StructureFieldCollection Fields { get; set; } = new StructureFieldCollection(); }
}
