// Stand-in for the OPC UA SDK base's value types: BuiltInType, TypeInfo, Variant (with its
// conversions), DataValue, ExtensionObject, ByteString and Matrix-free arrays.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Globalization;
using System.Xml;

namespace NormeTra.UaBase
{
    public enum BuiltInType
    {
        Null = 0, Boolean = 1, SByte = 2, Byte = 3, Int16 = 4, UInt16 = 5, Int32 = 6, UInt32 = 7, Int64 = 8, UInt64 = 9,
        Float = 10, Double = 11, String = 12, DateTime = 13, Guid = 14, ByteString = 15, XmlElement = 16, NodeId = 17,
        ExpandedNodeId = 18, StatusCode = 19, QualifiedName = 20, LocalizedText = 21, ExtensionObject = 22, DataValue = 23,
        Variant = 24, DiagnosticInfo = 25, Number = 26, Integer = 27, UInteger = 28, Enumeration = 29
    }

    public static class ValueRanks
    {
        public const int ScalarOrOneDimension = -3;
        public const int Any = -2;
        public const int Scalar = -1;
        public const int OneOrMoreDimensions = 0;
        public const int OneDimension = 1;
    }

    /// <summary>The built-in type and rank of a value.</summary>
    public class TypeInfo
    {
        public TypeInfo(BuiltInType builtInType, int valueRank) { BuiltInType = builtInType; ValueRank = valueRank; }
        public BuiltInType BuiltInType { get; }
        public int ValueRank { get; }
        public bool IsArray => ValueRank >= 0;

        public static readonly TypeInfo Unknown = new TypeInfo(BuiltInType.Null, ValueRanks.Any);

        public static class Arrays
        {
            public static readonly TypeInfo Boolean = new TypeInfo(BuiltInType.Boolean, ValueRanks.OneDimension);
            public static readonly TypeInfo Int32 = new TypeInfo(BuiltInType.Int32, ValueRanks.OneDimension);
            public static readonly TypeInfo UInt32 = new TypeInfo(BuiltInType.UInt32, ValueRanks.OneDimension);
            public static readonly TypeInfo Double = new TypeInfo(BuiltInType.Double, ValueRanks.OneDimension);
            public static readonly TypeInfo String = new TypeInfo(BuiltInType.String, ValueRanks.OneDimension);
            public static readonly TypeInfo ByteString = new TypeInfo(BuiltInType.ByteString, ValueRanks.OneDimension);
            public static readonly TypeInfo NodeId = new TypeInfo(BuiltInType.NodeId, ValueRanks.OneDimension);
            public static readonly TypeInfo LocalizedText = new TypeInfo(BuiltInType.LocalizedText, ValueRanks.OneDimension);
            public static readonly TypeInfo ExtensionObject = new TypeInfo(BuiltInType.ExtensionObject, ValueRanks.OneDimension);
            public static readonly TypeInfo Variant = new TypeInfo(BuiltInType.Variant, ValueRanks.OneDimension);
        }

        public static class Scalars
        {
            public static readonly TypeInfo Boolean = new TypeInfo(BuiltInType.Boolean, ValueRanks.Scalar);
            public static readonly TypeInfo SByte = new TypeInfo(BuiltInType.SByte, ValueRanks.Scalar);
            public static readonly TypeInfo Byte = new TypeInfo(BuiltInType.Byte, ValueRanks.Scalar);
            public static readonly TypeInfo Int16 = new TypeInfo(BuiltInType.Int16, ValueRanks.Scalar);
            public static readonly TypeInfo UInt16 = new TypeInfo(BuiltInType.UInt16, ValueRanks.Scalar);
            public static readonly TypeInfo Int32 = new TypeInfo(BuiltInType.Int32, ValueRanks.Scalar);
            public static readonly TypeInfo UInt32 = new TypeInfo(BuiltInType.UInt32, ValueRanks.Scalar);
            public static readonly TypeInfo Int64 = new TypeInfo(BuiltInType.Int64, ValueRanks.Scalar);
            public static readonly TypeInfo UInt64 = new TypeInfo(BuiltInType.UInt64, ValueRanks.Scalar);
            public static readonly TypeInfo Float = new TypeInfo(BuiltInType.Float, ValueRanks.Scalar);
            public static readonly TypeInfo Double = new TypeInfo(BuiltInType.Double, ValueRanks.Scalar);
            public static readonly TypeInfo String = new TypeInfo(BuiltInType.String, ValueRanks.Scalar);
            public static readonly TypeInfo DateTime = new TypeInfo(BuiltInType.DateTime, ValueRanks.Scalar);
            public static readonly TypeInfo Guid = new TypeInfo(BuiltInType.Guid, ValueRanks.Scalar);
            public static readonly TypeInfo ByteString = new TypeInfo(BuiltInType.ByteString, ValueRanks.Scalar);
            public static readonly TypeInfo NodeId = new TypeInfo(BuiltInType.NodeId, ValueRanks.Scalar);
            public static readonly TypeInfo ExpandedNodeId = new TypeInfo(BuiltInType.ExpandedNodeId, ValueRanks.Scalar);
            public static readonly TypeInfo StatusCode = new TypeInfo(BuiltInType.StatusCode, ValueRanks.Scalar);
            public static readonly TypeInfo QualifiedName = new TypeInfo(BuiltInType.QualifiedName, ValueRanks.Scalar);
            public static readonly TypeInfo LocalizedText = new TypeInfo(BuiltInType.LocalizedText, ValueRanks.Scalar);
            public static readonly TypeInfo ExtensionObject = new TypeInfo(BuiltInType.ExtensionObject, ValueRanks.Scalar);
            public static readonly TypeInfo Variant = new TypeInfo(BuiltInType.Variant, ValueRanks.Scalar);
        }

        /// <summary>The built-in type of a CLR value (arrays by their element type).</summary>
        public static BuiltInType GetBuiltInType(Type type)
        {
            if (type == null) return BuiltInType.Null;
            if (type.IsArray && type != typeof(byte[])) type = type.GetElementType();
            if (type.IsEnum) return BuiltInType.Int32;
            switch (Type.GetTypeCode(type))
            {
                case TypeCode.Boolean: return BuiltInType.Boolean;
                case TypeCode.SByte: return BuiltInType.SByte;
                case TypeCode.Byte: return BuiltInType.Byte;
                case TypeCode.Int16: return BuiltInType.Int16;
                case TypeCode.UInt16: return BuiltInType.UInt16;
                case TypeCode.Int32: return BuiltInType.Int32;
                case TypeCode.UInt32: return BuiltInType.UInt32;
                case TypeCode.Int64: return BuiltInType.Int64;
                case TypeCode.UInt64: return BuiltInType.UInt64;
                case TypeCode.Single: return BuiltInType.Float;
                case TypeCode.Double: return BuiltInType.Double;
                case TypeCode.Decimal: return BuiltInType.Double;
                case TypeCode.String: return BuiltInType.String;
                case TypeCode.DateTime: return BuiltInType.DateTime;
            }
            if (type == typeof(Guid)) return BuiltInType.Guid;
            if (type == typeof(byte[]) || type == typeof(ByteString)) return BuiltInType.ByteString;
            if (type == typeof(XmlElement)) return BuiltInType.XmlElement;
            if (type == typeof(NodeId)) return BuiltInType.NodeId;
            if (type == typeof(ExpandedNodeId)) return BuiltInType.ExpandedNodeId;
            if (type == typeof(StatusCode)) return BuiltInType.StatusCode;
            if (type == typeof(QualifiedName)) return BuiltInType.QualifiedName;
            if (type == typeof(LocalizedText)) return BuiltInType.LocalizedText;
            if (type == typeof(DataValue)) return BuiltInType.DataValue;
            if (type == typeof(Variant)) return BuiltInType.Variant;
            if (type == typeof(DiagnosticInfo)) return BuiltInType.DiagnosticInfo;
            return BuiltInType.ExtensionObject;
        }

        public static TypeInfo Construct(object value)
        {
            if (value == null) return Unknown;
            var type = value.GetType();
            bool array = type.IsArray && type != typeof(byte[]) || (value is IList && !(value is byte[]) && type.IsGenericType);
            Type element = type.IsArray ? type.GetElementType() : type.IsGenericType ? type.GetGenericArguments()[0] : type;
            return new TypeInfo(GetBuiltInType(array ? element : type), array ? ValueRanks.OneDimension : ValueRanks.Scalar);
        }

        public override bool Equals(object obj) => obj is TypeInfo t && t.BuiltInType == BuiltInType && t.ValueRank == ValueRank;
        public override int GetHashCode() => ((int)BuiltInType << 8) ^ ValueRank;
        public static bool operator ==(TypeInfo a, TypeInfo b) => ReferenceEquals(a, null) ? ReferenceEquals(b, null) : a.Equals(b);
        public static bool operator !=(TypeInfo a, TypeInfo b) => !(a == b);
        public override string ToString() => ValueRank >= 0 ? BuiltInType + "[]" : BuiltInType.ToString();
    }

    /// <summary>A value of one of the built-in types (or an array of them), with its conversions.</summary>
    public struct Variant : IFormattable
    {
        public static readonly Variant Null = new Variant();

        private object m_value;
        private TypeInfo m_typeInfo;

        public Variant(object value)
        {
            if (value is Variant v) { m_value = v.m_value; m_typeInfo = v.m_typeInfo; return; }
            if (value is ByteString bs) value = bs.Value;
            if (value is decimal d) value = (double)d;
            if (value is Enum e) value = Convert.ToInt32(e, CultureInfo.InvariantCulture);
            if (value is XmlNode node && !(value is XmlElement)) value = node.OuterXml;
            m_value = value;
            m_typeInfo = TypeInfo.Construct(value);
        }
        public Variant(object value, TypeInfo typeInfo) { m_value = value; m_typeInfo = typeInfo ?? TypeInfo.Construct(value); }
        public Variant(bool value) : this((object)value) { }
        public Variant(sbyte value) : this((object)value) { }
        public Variant(byte value) : this((object)value) { }
        public Variant(short value) : this((object)value) { }
        public Variant(ushort value) : this((object)value) { }
        public Variant(int value) : this((object)value) { }
        public Variant(uint value) : this((object)value) { }
        public Variant(long value) : this((object)value) { }
        public Variant(ulong value) : this((object)value) { }
        public Variant(float value) : this((object)value) { }
        public Variant(double value) : this((object)value) { }
        public Variant(string value) : this((object)value) { }
        public Variant(DateTime value) : this((object)value) { }
        public Variant(Guid value) : this((object)value) { }
        public Variant(byte[] value) : this((object)value) { }
        public Variant(NodeId value) : this((object)value) { }
        public Variant(ExpandedNodeId value) : this((object)value) { }
        public Variant(StatusCode value) : this((object)value) { }
        public Variant(QualifiedName value) : this((object)value) { }
        public Variant(LocalizedText value) : this((object)value) { }
        public Variant(ExtensionObject value) : this((object)value) { }

        public object Value => m_value;
        public TypeInfo TypeInfo => m_typeInfo ?? TypeInfo.Unknown;
        public BuiltInType DataType => TypeInfo.BuiltInType;
        public int ValueRank => TypeInfo.ValueRank;
        public bool IsArray => m_value is Array && !(m_value is byte[]) || (m_value is IList && m_value.GetType().IsGenericType);
        public bool IsNull => m_value == null;

        private static readonly CultureInfo Inv = CultureInfo.InvariantCulture;

        private object Scalar(string target)
        {
            if (m_value == null) throw new InvalidCastException("A null Variant cannot be converted to " + target + ".");
            if (IsArray) throw new InvalidCastException("An array Variant cannot be converted to " + target + ".");
            if (m_value is StatusCode sc) return sc.Code;
            if (m_value is LocalizedText lt) return lt.Text;
            return m_value;
        }

        public bool ToBoolean() { var v = Scalar("Boolean"); return v is string s ? bool.Parse(s) : Convert.ToBoolean(v, Inv); }
        public sbyte ToSByte() => Convert.ToSByte(Scalar("SByte"), Inv);
        public byte ToByte() => Convert.ToByte(Scalar("Byte"), Inv);
        public short ToInt16() => Convert.ToInt16(Scalar("Int16"), Inv);
        public ushort ToUInt16() => Convert.ToUInt16(Scalar("UInt16"), Inv);
        public int ToInt32() => Convert.ToInt32(Scalar("Int32"), Inv);
        public uint ToUInt32() => Convert.ToUInt32(Scalar("UInt32"), Inv);
        /// <summary>The number of elements of an array value; -1 for a scalar or null.</summary>
        public int ArrayLength => m_value is Array a ? a.Length : -1;
        private T[] ToArray<T>(Func<object, T> convert)
        {
            if (m_value == null) return null;
            if (m_value is T[] typed) return typed;
            if (m_value is Array a) { var r = new T[a.Length]; for (int i = 0; i < a.Length; i++) r[i] = convert(a.GetValue(i)); return r; }
            throw new InvalidCastException("The value is not an array.");
        }
        public bool[] ToBooleanArray() => ToArray(v => Convert.ToBoolean(v, Inv));
        public uint[] ToUInt32Array() => ToArray(v => Convert.ToUInt32(v, Inv));
        public NodeId[] ToNodeIdArray() => ToArray(v => v as NodeId ?? (v is ExpandedNodeId e ? (NodeId)e : null));
        public long ToInt64() => Convert.ToInt64(Scalar("Int64"), Inv);
        public ulong ToUInt64() => Convert.ToUInt64(Scalar("UInt64"), Inv);
        public float ToFloat() => Convert.ToSingle(Scalar("Float"), Inv);
        public double ToDouble() => Convert.ToDouble(Scalar("Double"), Inv);
        public DateTime ToDateTime() { var v = Scalar("DateTime"); return v is string s ? DateTime.Parse(s, Inv, DateTimeStyles.RoundtripKind) : Convert.ToDateTime(v, Inv); }
        public Guid ToGuid() { var v = Scalar("Guid"); return v is Guid g ? g : Guid.Parse(Convert.ToString(v, Inv)); }
        public byte[] ToByteString() => m_value as byte[] ?? (m_value is string s ? Convert.FromBase64String(s) : throw new InvalidCastException("Not a ByteString."));
        public NodeId ToNodeId() => m_value as NodeId ?? (m_value is ExpandedNodeId e ? e.InnerNodeId : m_value is string s ? NodeId.Parse(s) : throw new InvalidCastException("Not a NodeId."));
        public ExpandedNodeId ToExpandedNodeId() => m_value as ExpandedNodeId ?? (m_value is NodeId n ? new ExpandedNodeId(n) : m_value is string s ? ExpandedNodeId.Parse(s) : throw new InvalidCastException("Not an ExpandedNodeId."));
        public StatusCode ToStatusCode() => m_value is StatusCode s ? s : new StatusCode(Convert.ToUInt32(Scalar("StatusCode"), Inv));
        public QualifiedName ToQualifiedName() => m_value as QualifiedName ?? (m_value is string s ? QualifiedName.Parse(s) : throw new InvalidCastException("Not a QualifiedName."));
        public LocalizedText ToLocalizedText() => m_value as LocalizedText ?? new LocalizedText(Convert.ToString(Scalar("LocalizedText"), Inv));
        public T[] ToArray<T>() => m_value == null ? null : m_value is T[] a ? a : ConvertArray<T>((IEnumerable)m_value);
        public string[] ToStringArray() => ToArray<string>();
        public byte[][] ToByteStringArray() => ToArray<byte[]>();
        public ExtensionObject[] ToExtensionObjectArray() => ToArray<ExtensionObject>();

        private static T[] ConvertArray<T>(IEnumerable values)
        {
            var list = new List<T>();
            foreach (var o in values) list.Add(o is T t ? t : (T)Convert.ChangeType(o is Variant v ? v.Value : o, typeof(T), Inv));
            return list.ToArray();
        }

        /// <summary>The value as T; the default where it is null or of another type.</summary>
        public T GetValue<T>(T defaultValue)
        {
            if (m_value is T t) return t;
            if (m_value == null) return defaultValue;
            try { return (T)Convert.ChangeType(Scalar(typeof(T).Name), Nullable.GetUnderlyingType(typeof(T)) ?? typeof(T), Inv); }
            catch (Exception) { return defaultValue; }
        }

        public override string ToString()
        {
            if (m_value == null) return "";
            if (m_value is byte[] b) return Convert.ToBase64String(b);
            if (m_value is DateTime dt) return dt.ToString("o", Inv);
            if (m_value is double d) return d.ToString("R", Inv);
            if (m_value is float f) return f.ToString("R", Inv);
            if (m_value is XmlElement x) return x.OuterXml;
            if (IsArray)
            {
                var parts = new List<string>();
                foreach (var o in (IEnumerable)m_value) parts.Add(new Variant(o).ToString());
                return "{" + string.Join("|", parts) + "}";
            }
            return Convert.ToString(m_value, Inv);
        }
        public string ToString(string format, IFormatProvider formatProvider) => m_value is IFormattable f ? f.ToString(format, formatProvider) : ToString();

        public override bool Equals(object obj)
        {
            object other = obj is Variant v ? v.m_value : obj;
            if (m_value == null || other == null) return m_value == null && other == null;
            if (m_value is Array a && other is Array b)
            {
                if (a.Length != b.Length) return false;
                for (int ii = 0; ii < a.Length; ii++) if (!new Variant(a.GetValue(ii)).Equals(b.GetValue(ii))) return false;
                return true;
            }
            return m_value.Equals(other);
        }
        public override int GetHashCode() => m_value?.GetHashCode() ?? 0;
        public static bool operator ==(Variant a, Variant b) => a.Equals(b);
        public static bool operator !=(Variant a, Variant b) => !a.Equals(b);

        public static implicit operator Variant(bool v) => new Variant(v);
        public static implicit operator Variant(int v) => new Variant(v);
        public static implicit operator Variant(uint v) => new Variant(v);
        public static implicit operator Variant(double v) => new Variant(v);
        public static implicit operator Variant(string v) => new Variant(v);
        public static implicit operator Variant(NodeId v) => new Variant(v);
        public static implicit operator Variant(sbyte v) => new Variant(v);
        public static implicit operator Variant(byte v) => new Variant(v);
        public static implicit operator Variant(short v) => new Variant(v);
        public static implicit operator Variant(ushort v) => new Variant(v);
        public static implicit operator Variant(long v) => new Variant(v);
        public static implicit operator Variant(ulong v) => new Variant(v);
        public static implicit operator Variant(float v) => new Variant(v);
        public static implicit operator Variant(DateTime v) => new Variant(v);
        public static implicit operator Variant(Guid v) => new Variant(v);
        public static implicit operator Variant(byte[] v) => new Variant(v);
        public static implicit operator Variant(string[] v) => new Variant(v);
        public static implicit operator Variant(NodeId[] v) => new Variant(v);
        public static implicit operator Variant(LocalizedText[] v) => new Variant(v);
        public static implicit operator Variant(LocalizedText v) => new Variant(v);
        public static implicit operator Variant(QualifiedName v) => new Variant(v);
        public static implicit operator Variant(ExtensionObject v) => new Variant(v);
        public static implicit operator Variant(ExtensionObject[] v) => new Variant(v);
        /// <summary>An array of structures travels as an array of ExtensionObjects.</summary>
        public static implicit operator Variant(GenericEncodeableObject[] v)
            => v == null ? Null : new Variant(Array.ConvertAll(v, o => o == null ? null : new ExtensionObject(o.BinaryEncodingId ?? o.TypeId, o)), new TypeInfo(BuiltInType.ExtensionObject, ValueRanks.OneDimension));
    }

    /// <summary>A value with its status and timestamps.</summary>
    public class DataValue : ICloneable
    {
        public DataValue() { }
        public DataValue(Variant value) { WrappedValue = value; }
        public DataValue(Variant value, StatusCode statusCode) { WrappedValue = value; StatusCode = statusCode; }
        public DataValue(Variant value, StatusCode statusCode, DateTime sourceTimestamp, DateTime serverTimestamp)
        { WrappedValue = value; StatusCode = statusCode; SourceTimestamp = sourceTimestamp; ServerTimestamp = serverTimestamp; }
        public DataValue(StatusCode statusCode) { StatusCode = statusCode; }
        public DataValue(uint statusCode) : this(new StatusCode(statusCode)) { }

        /// <summary>Clears the timestamps the client did not ask for.</summary>
        public DataValue ApplyTimestampFilter(TimestampsToReturn timestampsToReturn)
        {
            if (timestampsToReturn != TimestampsToReturn.Source && timestampsToReturn != TimestampsToReturn.Both) { SourceTimestamp = DateTime.MinValue; SourcePicoseconds = 0; }
            if (timestampsToReturn != TimestampsToReturn.Server && timestampsToReturn != TimestampsToReturn.Both) { ServerTimestamp = DateTime.MinValue; ServerPicoseconds = 0; }
            return this;
        }

        public Variant WrappedValue { get; set; }
        public object Value { get => WrappedValue.Value; set => WrappedValue = new Variant(value); }
        public StatusCode StatusCode { get; set; }
        public DateTime SourceTimestamp { get; set; }
        public ushort SourcePicoseconds { get; set; }
        public DateTime ServerTimestamp { get; set; }
        public ushort ServerPicoseconds { get; set; }

        public T GetValue<T>(T defaultValue) => StatusCode.IsBad() ? defaultValue : WrappedValue.GetValue(defaultValue);
        public T GetValue<T>() => GetValue(default(T));
        public static bool IsGood(DataValue value) => value != null && value.StatusCode.IsGood();
        public static bool IsBad(DataValue value) => value == null || value.StatusCode.IsBad();
        public object Clone() => MemberwiseClone();
        public override string ToString() => WrappedValue.ToString();
    }

    /// <summary>An encoded or decoded structure, identified by its type (encoding) id.</summary>
    public class ExtensionObject : ICloneable
    {
        public ExtensionObject() { }
        public ExtensionObject(object body) { Body = body; if (body is IEncodeable e) TypeId = e.BinaryEncodingId; }
        public ExtensionObject(ExpandedNodeId typeId, object body) { TypeId = typeId; Body = body; }
        public ExpandedNodeId TypeId { get; set; } = ExpandedNodeId.Null;
        public object Body { get; set; }
        public static bool IsNull(ExtensionObject value) => value == null || value.Body == null;
        public static object ToEncodeable(ExtensionObject value) => value?.Body;
        /// <summary>The bodies of type T of the extension objects (null for a null array).</summary>
        public static T[] GetArray<T>(IEnumerable<ExtensionObject> values) where T : class => values?.Select(v => v?.Body as T).ToArray();
        public static T GetObject<T>(ExtensionObject value) where T : class => value?.Body as T;
        public object Clone() => new ExtensionObject(TypeId, TypeUtils.Clone(Body));
        public override string ToString() => Body?.ToString() ?? "";
    }

    /// <summary>A structure that knows its type ids.</summary>
    public interface IEncodeable
    {
        ExpandedNodeId TypeId { get; }
        ExpandedNodeId BinaryEncodingId { get; }
        ExpandedNodeId XmlEncodingId { get; }
    }

    /// <summary>A byte string; converts to and from byte[] and prints as hex.</summary>
    public struct ByteString
    {
        public ByteString(byte[] value) { Value = value; }
        public byte[] Value { get; }
        public static bool IsNull(byte[] value) => value == null || value.Length == 0;
        public static implicit operator ByteString(byte[] value) => new ByteString(value);
        public static implicit operator byte[](ByteString value) => value.Value;
        public override string ToString() => Value == null ? "(null)" : BitConverter.ToString(Value).Replace("-", "");
        /// <summary>Byte strings compare by content.</summary>
        public static bool operator ==(ByteString a, ByteString b) => a.Value == null ? b.Value == null : b.Value != null && a.Value.AsSpan().SequenceEqual(b.Value);
        public static bool operator !=(ByteString a, ByteString b) => !(a == b);
        public override bool Equals(object obj) => obj is ByteString b ? this == b : obj is byte[] bytes && this == new ByteString(bytes);
        public override int GetHashCode() => Value == null ? 0 : Value.Length == 0 ? 1 : Value.Length * 31 + Value[0];
    }
}
