// Stand-in for the OPC UA SDK base's generated collection types (ListOfX): lists that convert
// to and from arrays.
using System;
using System.Collections.Generic;

namespace NormeTra.UaBase
{
    public partial class StringCollection : List<string>, ICloneable
    {
        public StringCollection() { }
        public StringCollection(int capacity) : base(capacity) { }
        public StringCollection(IEnumerable<string> values) : base(values ?? Array.Empty<string>()) { }
        public static implicit operator StringCollection(string[] values) => new StringCollection(values);
        public static implicit operator string[](StringCollection values) => values?.ToArray();
        public object Clone() { var c = new StringCollection(Count); foreach (var v in this) c.Add((string)TypeUtils.Clone(v)); return c; }
    }
    public partial class ByteStringCollection : List<byte[]>, ICloneable
    {
        public ByteStringCollection() { }
        public ByteStringCollection(int capacity) : base(capacity) { }
        public ByteStringCollection(IEnumerable<byte[]> values) : base(values ?? Array.Empty<byte[]>()) { }
        public static implicit operator ByteStringCollection(byte[][] values) => new ByteStringCollection(values);
        public static explicit operator byte[][](ByteStringCollection values) => values?.ToArray();
        public object Clone() { var c = new ByteStringCollection(Count); foreach (var v in this) c.Add((byte[])TypeUtils.Clone(v)); return c; }
    }
    public partial class VariantCollection : List<Variant>, ICloneable
    {
        public VariantCollection() { }
        public VariantCollection(int capacity) : base(capacity) { }
        public VariantCollection(IEnumerable<Variant> values) : base(values ?? Array.Empty<Variant>()) { }
        public static implicit operator VariantCollection(Variant[] values) => new VariantCollection(values);
        public static implicit operator Variant[](VariantCollection values) => values?.ToArray();
        public object Clone() { var c = new VariantCollection(Count); foreach (var v in this) c.Add((Variant)TypeUtils.Clone(v)); return c; }
    }
    public partial class StatusCodeCollection : List<StatusCode>, ICloneable
    {
        public StatusCodeCollection() { }
        public StatusCodeCollection(int capacity) : base(capacity) { }
        public StatusCodeCollection(IEnumerable<StatusCode> values) : base(values ?? Array.Empty<StatusCode>()) { }
        public static implicit operator StatusCodeCollection(StatusCode[] values) => new StatusCodeCollection(values);
        public static implicit operator StatusCode[](StatusCodeCollection values) => values?.ToArray();
        public object Clone() { var c = new StatusCodeCollection(Count); foreach (var v in this) c.Add((StatusCode)TypeUtils.Clone(v)); return c; }
    }
    public partial class DiagnosticInfoCollection : List<DiagnosticInfo>, ICloneable
    {
        public DiagnosticInfoCollection() { }
        public DiagnosticInfoCollection(int capacity) : base(capacity) { }
        public DiagnosticInfoCollection(IEnumerable<DiagnosticInfo> values) : base(values ?? Array.Empty<DiagnosticInfo>()) { }
        public static implicit operator DiagnosticInfoCollection(DiagnosticInfo[] values) => new DiagnosticInfoCollection(values);
        public static implicit operator DiagnosticInfo[](DiagnosticInfoCollection values) => values?.ToArray();
        public object Clone() { var c = new DiagnosticInfoCollection(Count); foreach (var v in this) c.Add((DiagnosticInfo)TypeUtils.Clone(v)); return c; }
    }
    public partial class DataValueCollection : List<DataValue>, ICloneable
    {
        public DataValueCollection() { }
        public DataValueCollection(int capacity) : base(capacity) { }
        public DataValueCollection(IEnumerable<DataValue> values) : base(values ?? Array.Empty<DataValue>()) { }
        public static implicit operator DataValueCollection(DataValue[] values) => new DataValueCollection(values);
        public static implicit operator DataValue[](DataValueCollection values) => values?.ToArray();
        public object Clone() { var c = new DataValueCollection(Count); foreach (var v in this) c.Add((DataValue)TypeUtils.Clone(v)); return c; }
    }
    public partial class NodeIdCollection : List<NodeId>, ICloneable
    {
        public NodeIdCollection() { }
        public NodeIdCollection(int capacity) : base(capacity) { }
        public NodeIdCollection(IEnumerable<NodeId> values) : base(values ?? Array.Empty<NodeId>()) { }
        public static implicit operator NodeIdCollection(NodeId[] values) => new NodeIdCollection(values);
        public static implicit operator NodeId[](NodeIdCollection values) => values?.ToArray();
        public object Clone() { var c = new NodeIdCollection(Count); foreach (var v in this) c.Add((NodeId)TypeUtils.Clone(v)); return c; }
    }
    public partial class QualifiedNameCollection : List<QualifiedName>, ICloneable
    {
        public QualifiedNameCollection() { }
        public QualifiedNameCollection(int capacity) : base(capacity) { }
        public QualifiedNameCollection(IEnumerable<QualifiedName> values) : base(values ?? Array.Empty<QualifiedName>()) { }
        public static implicit operator QualifiedNameCollection(QualifiedName[] values) => new QualifiedNameCollection(values);
        public static implicit operator QualifiedName[](QualifiedNameCollection values) => values?.ToArray();
        public object Clone() { var c = new QualifiedNameCollection(Count); foreach (var v in this) c.Add((QualifiedName)TypeUtils.Clone(v)); return c; }
    }
    public partial class ExtensionObjectCollection : List<ExtensionObject>, ICloneable
    {
        public ExtensionObjectCollection() { }
        public ExtensionObjectCollection(int capacity) : base(capacity) { }
        public ExtensionObjectCollection(IEnumerable<ExtensionObject> values) : base(values ?? Array.Empty<ExtensionObject>()) { }
        public static implicit operator ExtensionObjectCollection(ExtensionObject[] values) => new ExtensionObjectCollection(values);
        public static implicit operator ExtensionObject[](ExtensionObjectCollection values) => values?.ToArray();
        public object Clone() { var c = new ExtensionObjectCollection(Count); foreach (var v in this) c.Add((ExtensionObject)TypeUtils.Clone(v)); return c; }
    }
    public partial class UInt32Collection : List<uint>, ICloneable
    {
        public UInt32Collection() { }
        public UInt32Collection(int capacity) : base(capacity) { }
        public UInt32Collection(IEnumerable<uint> values) : base(values ?? Array.Empty<uint>()) { }
        public static implicit operator UInt32Collection(uint[] values) => new UInt32Collection(values);
        public static implicit operator uint[](UInt32Collection values) => values?.ToArray();
        public object Clone() { var c = new UInt32Collection(Count); foreach (var v in this) c.Add((uint)TypeUtils.Clone(v)); return c; }
    }
    public partial class DateTimeCollection : List<DateTime>, ICloneable
    {
        public DateTimeCollection() { }
        public DateTimeCollection(int capacity) : base(capacity) { }
        public DateTimeCollection(IEnumerable<DateTime> values) : base(values ?? Array.Empty<DateTime>()) { }
        public static implicit operator DateTimeCollection(DateTime[] values) => new DateTimeCollection(values);
        public static implicit operator DateTime[](DateTimeCollection values) => values?.ToArray();
        public object Clone() { var c = new DateTimeCollection(Count); foreach (var v in this) c.Add((DateTime)TypeUtils.Clone(v)); return c; }
    }
    public partial class ReadValueIdCollection : List<ReadValueId>, ICloneable
    {
        public ReadValueIdCollection() { }
        public ReadValueIdCollection(int capacity) : base(capacity) { }
        public ReadValueIdCollection(IEnumerable<ReadValueId> values) : base(values ?? Array.Empty<ReadValueId>()) { }
        public static implicit operator ReadValueIdCollection(ReadValueId[] values) => new ReadValueIdCollection(values);
        public static implicit operator ReadValueId[](ReadValueIdCollection values) => values?.ToArray();
        public object Clone() { var c = new ReadValueIdCollection(Count); foreach (var v in this) c.Add((ReadValueId)TypeUtils.Clone(v)); return c; }
    }
    public partial class WriteValueCollection : List<WriteValue>, ICloneable
    {
        public WriteValueCollection() { }
        public WriteValueCollection(int capacity) : base(capacity) { }
        public WriteValueCollection(IEnumerable<WriteValue> values) : base(values ?? Array.Empty<WriteValue>()) { }
        public static implicit operator WriteValueCollection(WriteValue[] values) => new WriteValueCollection(values);
        public static implicit operator WriteValue[](WriteValueCollection values) => values?.ToArray();
        public object Clone() { var c = new WriteValueCollection(Count); foreach (var v in this) c.Add((WriteValue)TypeUtils.Clone(v)); return c; }
    }
    public partial class BrowseDescriptionCollection : List<BrowseDescription>, ICloneable
    {
        public BrowseDescriptionCollection() { }
        public BrowseDescriptionCollection(int capacity) : base(capacity) { }
        public BrowseDescriptionCollection(IEnumerable<BrowseDescription> values) : base(values ?? Array.Empty<BrowseDescription>()) { }
        public static implicit operator BrowseDescriptionCollection(BrowseDescription[] values) => new BrowseDescriptionCollection(values);
        public static implicit operator BrowseDescription[](BrowseDescriptionCollection values) => values?.ToArray();
        public object Clone() { var c = new BrowseDescriptionCollection(Count); foreach (var v in this) c.Add((BrowseDescription)TypeUtils.Clone(v)); return c; }
    }
    public partial class BrowseResultCollection : List<BrowseResult>, ICloneable
    {
        public BrowseResultCollection() { }
        public BrowseResultCollection(int capacity) : base(capacity) { }
        public BrowseResultCollection(IEnumerable<BrowseResult> values) : base(values ?? Array.Empty<BrowseResult>()) { }
        public static implicit operator BrowseResultCollection(BrowseResult[] values) => new BrowseResultCollection(values);
        public static implicit operator BrowseResult[](BrowseResultCollection values) => values?.ToArray();
        public object Clone() { var c = new BrowseResultCollection(Count); foreach (var v in this) c.Add((BrowseResult)TypeUtils.Clone(v)); return c; }
    }
    public partial class ReferenceDescriptionCollection : List<ReferenceDescription>, ICloneable
    {
        public ReferenceDescriptionCollection() { }
        public ReferenceDescriptionCollection(int capacity) : base(capacity) { }
        public ReferenceDescriptionCollection(IEnumerable<ReferenceDescription> values) : base(values ?? Array.Empty<ReferenceDescription>()) { }
        public static implicit operator ReferenceDescriptionCollection(ReferenceDescription[] values) => new ReferenceDescriptionCollection(values);
        public static implicit operator ReferenceDescription[](ReferenceDescriptionCollection values) => values?.ToArray();
        public object Clone() { var c = new ReferenceDescriptionCollection(Count); foreach (var v in this) c.Add((ReferenceDescription)TypeUtils.Clone(v)); return c; }
    }
    public partial class BrowsePathCollection : List<BrowsePath>, ICloneable
    {
        public BrowsePathCollection() { }
        public BrowsePathCollection(int capacity) : base(capacity) { }
        public BrowsePathCollection(IEnumerable<BrowsePath> values) : base(values ?? Array.Empty<BrowsePath>()) { }
        public static implicit operator BrowsePathCollection(BrowsePath[] values) => new BrowsePathCollection(values);
        public static implicit operator BrowsePath[](BrowsePathCollection values) => values?.ToArray();
        public object Clone() { var c = new BrowsePathCollection(Count); foreach (var v in this) c.Add((BrowsePath)TypeUtils.Clone(v)); return c; }
    }
    public partial class BrowsePathResultCollection : List<BrowsePathResult>, ICloneable
    {
        public BrowsePathResultCollection() { }
        public BrowsePathResultCollection(int capacity) : base(capacity) { }
        public BrowsePathResultCollection(IEnumerable<BrowsePathResult> values) : base(values ?? Array.Empty<BrowsePathResult>()) { }
        public static implicit operator BrowsePathResultCollection(BrowsePathResult[] values) => new BrowsePathResultCollection(values);
        public static implicit operator BrowsePathResult[](BrowsePathResultCollection values) => values?.ToArray();
        public object Clone() { var c = new BrowsePathResultCollection(Count); foreach (var v in this) c.Add((BrowsePathResult)TypeUtils.Clone(v)); return c; }
    }
    public partial class BrowsePathTargetCollection : List<BrowsePathTarget>, ICloneable
    {
        public BrowsePathTargetCollection() { }
        public BrowsePathTargetCollection(int capacity) : base(capacity) { }
        public BrowsePathTargetCollection(IEnumerable<BrowsePathTarget> values) : base(values ?? Array.Empty<BrowsePathTarget>()) { }
        public static implicit operator BrowsePathTargetCollection(BrowsePathTarget[] values) => new BrowsePathTargetCollection(values);
        public static implicit operator BrowsePathTarget[](BrowsePathTargetCollection values) => values?.ToArray();
        public object Clone() { var c = new BrowsePathTargetCollection(Count); foreach (var v in this) c.Add((BrowsePathTarget)TypeUtils.Clone(v)); return c; }
    }
    public partial class RelativePathElementCollection : List<RelativePathElement>, ICloneable
    {
        public RelativePathElementCollection() { }
        public RelativePathElementCollection(int capacity) : base(capacity) { }
        public RelativePathElementCollection(IEnumerable<RelativePathElement> values) : base(values ?? Array.Empty<RelativePathElement>()) { }
        public static implicit operator RelativePathElementCollection(RelativePathElement[] values) => new RelativePathElementCollection(values);
        public static implicit operator RelativePathElement[](RelativePathElementCollection values) => values?.ToArray();
        public object Clone() { var c = new RelativePathElementCollection(Count); foreach (var v in this) c.Add((RelativePathElement)TypeUtils.Clone(v)); return c; }
    }
    public partial class CallMethodRequestCollection : List<CallMethodRequest>, ICloneable
    {
        public CallMethodRequestCollection() { }
        public CallMethodRequestCollection(int capacity) : base(capacity) { }
        public CallMethodRequestCollection(IEnumerable<CallMethodRequest> values) : base(values ?? Array.Empty<CallMethodRequest>()) { }
        public static implicit operator CallMethodRequestCollection(CallMethodRequest[] values) => new CallMethodRequestCollection(values);
        public static implicit operator CallMethodRequest[](CallMethodRequestCollection values) => values?.ToArray();
        public object Clone() { var c = new CallMethodRequestCollection(Count); foreach (var v in this) c.Add((CallMethodRequest)TypeUtils.Clone(v)); return c; }
    }
    public partial class CallMethodResultCollection : List<CallMethodResult>, ICloneable
    {
        public CallMethodResultCollection() { }
        public CallMethodResultCollection(int capacity) : base(capacity) { }
        public CallMethodResultCollection(IEnumerable<CallMethodResult> values) : base(values ?? Array.Empty<CallMethodResult>()) { }
        public static implicit operator CallMethodResultCollection(CallMethodResult[] values) => new CallMethodResultCollection(values);
        public static implicit operator CallMethodResult[](CallMethodResultCollection values) => values?.ToArray();
        public object Clone() { var c = new CallMethodResultCollection(Count); foreach (var v in this) c.Add((CallMethodResult)TypeUtils.Clone(v)); return c; }
    }
    public partial class EndpointDescriptionCollection : List<EndpointDescription>, ICloneable
    {
        public EndpointDescriptionCollection() { }
        public EndpointDescriptionCollection(int capacity) : base(capacity) { }
        public EndpointDescriptionCollection(IEnumerable<EndpointDescription> values) : base(values ?? Array.Empty<EndpointDescription>()) { }
        public static implicit operator EndpointDescriptionCollection(EndpointDescription[] values) => new EndpointDescriptionCollection(values);
        public static implicit operator EndpointDescription[](EndpointDescriptionCollection values) => values?.ToArray();
        public object Clone() { var c = new EndpointDescriptionCollection(Count); foreach (var v in this) c.Add((EndpointDescription)TypeUtils.Clone(v)); return c; }
    }
    public partial class ApplicationDescriptionCollection : List<ApplicationDescription>, ICloneable
    {
        public ApplicationDescriptionCollection() { }
        public ApplicationDescriptionCollection(int capacity) : base(capacity) { }
        public ApplicationDescriptionCollection(IEnumerable<ApplicationDescription> values) : base(values ?? Array.Empty<ApplicationDescription>()) { }
        public static implicit operator ApplicationDescriptionCollection(ApplicationDescription[] values) => new ApplicationDescriptionCollection(values);
        public static implicit operator ApplicationDescription[](ApplicationDescriptionCollection values) => values?.ToArray();
        public object Clone() { var c = new ApplicationDescriptionCollection(Count); foreach (var v in this) c.Add((ApplicationDescription)TypeUtils.Clone(v)); return c; }
    }
    public partial class UserTokenPolicyCollection : List<UserTokenPolicy>, ICloneable
    {
        public UserTokenPolicyCollection() { }
        public UserTokenPolicyCollection(int capacity) : base(capacity) { }
        public UserTokenPolicyCollection(IEnumerable<UserTokenPolicy> values) : base(values ?? Array.Empty<UserTokenPolicy>()) { }
        public static implicit operator UserTokenPolicyCollection(UserTokenPolicy[] values) => new UserTokenPolicyCollection(values);
        public static implicit operator UserTokenPolicy[](UserTokenPolicyCollection values) => values?.ToArray();
        public object Clone() { var c = new UserTokenPolicyCollection(Count); foreach (var v in this) c.Add((UserTokenPolicy)TypeUtils.Clone(v)); return c; }
    }
    public partial class SignedSoftwareCertificateCollection : List<SignedSoftwareCertificate>, ICloneable
    {
        public SignedSoftwareCertificateCollection() { }
        public SignedSoftwareCertificateCollection(int capacity) : base(capacity) { }
        public SignedSoftwareCertificateCollection(IEnumerable<SignedSoftwareCertificate> values) : base(values ?? Array.Empty<SignedSoftwareCertificate>()) { }
        public static implicit operator SignedSoftwareCertificateCollection(SignedSoftwareCertificate[] values) => new SignedSoftwareCertificateCollection(values);
        public static implicit operator SignedSoftwareCertificate[](SignedSoftwareCertificateCollection values) => values?.ToArray();
        public object Clone() { var c = new SignedSoftwareCertificateCollection(Count); foreach (var v in this) c.Add((SignedSoftwareCertificate)TypeUtils.Clone(v)); return c; }
    }
    public partial class SimpleAttributeOperandCollection : List<SimpleAttributeOperand>, ICloneable
    {
        public SimpleAttributeOperandCollection() { }
        public SimpleAttributeOperandCollection(int capacity) : base(capacity) { }
        public SimpleAttributeOperandCollection(IEnumerable<SimpleAttributeOperand> values) : base(values ?? Array.Empty<SimpleAttributeOperand>()) { }
        public static implicit operator SimpleAttributeOperandCollection(SimpleAttributeOperand[] values) => new SimpleAttributeOperandCollection(values);
        public static implicit operator SimpleAttributeOperand[](SimpleAttributeOperandCollection values) => values?.ToArray();
        public object Clone() { var c = new SimpleAttributeOperandCollection(Count); foreach (var v in this) c.Add((SimpleAttributeOperand)TypeUtils.Clone(v)); return c; }
    }
    public partial class ContentFilterElementCollection : List<ContentFilterElement>, ICloneable
    {
        public ContentFilterElementCollection() { }
        public ContentFilterElementCollection(int capacity) : base(capacity) { }
        public ContentFilterElementCollection(IEnumerable<ContentFilterElement> values) : base(values ?? Array.Empty<ContentFilterElement>()) { }
        public static implicit operator ContentFilterElementCollection(ContentFilterElement[] values) => new ContentFilterElementCollection(values);
        public static implicit operator ContentFilterElement[](ContentFilterElementCollection values) => values?.ToArray();
        public object Clone() { var c = new ContentFilterElementCollection(Count); foreach (var v in this) c.Add((ContentFilterElement)TypeUtils.Clone(v)); return c; }
    }
    public partial class ContentFilterElementResultCollection : List<ContentFilterElementResult>, ICloneable
    {
        public ContentFilterElementResultCollection() { }
        public ContentFilterElementResultCollection(int capacity) : base(capacity) { }
        public ContentFilterElementResultCollection(IEnumerable<ContentFilterElementResult> values) : base(values ?? Array.Empty<ContentFilterElementResult>()) { }
        public static implicit operator ContentFilterElementResultCollection(ContentFilterElementResult[] values) => new ContentFilterElementResultCollection(values);
        public static implicit operator ContentFilterElementResult[](ContentFilterElementResultCollection values) => values?.ToArray();
        public object Clone() { var c = new ContentFilterElementResultCollection(Count); foreach (var v in this) c.Add((ContentFilterElementResult)TypeUtils.Clone(v)); return c; }
    }
    public partial class QueryDataSetCollection : List<QueryDataSet>, ICloneable
    {
        public QueryDataSetCollection() { }
        public QueryDataSetCollection(int capacity) : base(capacity) { }
        public QueryDataSetCollection(IEnumerable<QueryDataSet> values) : base(values ?? Array.Empty<QueryDataSet>()) { }
        public static implicit operator QueryDataSetCollection(QueryDataSet[] values) => new QueryDataSetCollection(values);
        public static implicit operator QueryDataSet[](QueryDataSetCollection values) => values?.ToArray();
        public object Clone() { var c = new QueryDataSetCollection(Count); foreach (var v in this) c.Add((QueryDataSet)TypeUtils.Clone(v)); return c; }
    }
    public partial class ParsingResultCollection : List<ParsingResult>, ICloneable
    {
        public ParsingResultCollection() { }
        public ParsingResultCollection(int capacity) : base(capacity) { }
        public ParsingResultCollection(IEnumerable<ParsingResult> values) : base(values ?? Array.Empty<ParsingResult>()) { }
        public static implicit operator ParsingResultCollection(ParsingResult[] values) => new ParsingResultCollection(values);
        public static implicit operator ParsingResult[](ParsingResultCollection values) => values?.ToArray();
        public object Clone() { var c = new ParsingResultCollection(Count); foreach (var v in this) c.Add((ParsingResult)TypeUtils.Clone(v)); return c; }
    }
    public partial class NodeTypeDescriptionCollection : List<NodeTypeDescription>, ICloneable
    {
        public NodeTypeDescriptionCollection() { }
        public NodeTypeDescriptionCollection(int capacity) : base(capacity) { }
        public NodeTypeDescriptionCollection(IEnumerable<NodeTypeDescription> values) : base(values ?? Array.Empty<NodeTypeDescription>()) { }
        public static implicit operator NodeTypeDescriptionCollection(NodeTypeDescription[] values) => new NodeTypeDescriptionCollection(values);
        public static implicit operator NodeTypeDescription[](NodeTypeDescriptionCollection values) => values?.ToArray();
        public object Clone() { var c = new NodeTypeDescriptionCollection(Count); foreach (var v in this) c.Add((NodeTypeDescription)TypeUtils.Clone(v)); return c; }
    }
    public partial class StructureFieldCollection : List<StructureField>, ICloneable
    {
        public StructureFieldCollection() { }
        public StructureFieldCollection(int capacity) : base(capacity) { }
        public StructureFieldCollection(IEnumerable<StructureField> values) : base(values ?? Array.Empty<StructureField>()) { }
        public static implicit operator StructureFieldCollection(StructureField[] values) => new StructureFieldCollection(values);
        public static implicit operator StructureField[](StructureFieldCollection values) => values?.ToArray();
        public object Clone() { var c = new StructureFieldCollection(Count); foreach (var v in this) c.Add((StructureField)TypeUtils.Clone(v)); return c; }
    }
}
