// Stand-in for the OPC UA SDK base's generic structure model: a structured data type described
// at run time (GenericStructureDataType with its fields) and a value of it
// (GenericEncodeableObject, one Variant a field), plus the OPC UA binary decoding of such a
// value from an ExtensionObject body.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;

namespace NormeTra.UaBase
{
    public enum GenericDataTypeClass { Simple = 0, Enumerated = 1, Enumeration = 1, Structured = 2, OptionSet = 3, Union = 4, UnionWithEnumeratedTag = 5 }

    public class GenericDataType
    {
        public GenericDataType(System.Xml.XmlQualifiedName name, ExpandedNodeId typeId, GenericDataTypeClass typeClass, BuiltInType builtInType)
        { Name = name; TypeId = typeId; TypeClass = typeClass; BuiltInType = builtInType; }
        /// <summary>A name given as a browse name takes the namespace URI of the type id.</summary>
        public GenericDataType(QualifiedName name, ExpandedNodeId typeId, GenericDataTypeClass typeClass, BuiltInType builtInType)
            : this(name == null ? null : new System.Xml.XmlQualifiedName(name.Name, typeId?.NamespaceUri ?? string.Empty), typeId, typeClass, builtInType) { }
        /// <summary>The type's name, in the namespace of the dictionary that describes it.</summary>
        public System.Xml.XmlQualifiedName Name { get; }
        public ExpandedNodeId TypeId { get; set; }
        public ExpandedNodeId DataTypeId { get => TypeId; set => TypeId = value; }
        public GenericDataTypeClass TypeClass { get; }
        public BuiltInType BuiltInType { get; }
        public override string ToString() => Name?.Name ?? TypeId?.ToString();

        /// <summary>The simple type of a namespace-0 built-in data type id (i=1 … i=29).</summary>
        public static GenericDataType FromBuiltInType(BuiltInType type)
            => new GenericDataType(new QualifiedName(type.ToString()), new ExpandedNodeId((uint)type), type == BuiltInType.Enumeration ? GenericDataTypeClass.Enumerated : GenericDataTypeClass.Simple, type == BuiltInType.Enumeration ? BuiltInType.Int32 : type);
    }

    public class GenericStructureDataTypeField
    {
        public string Name { get; set; }
        public GenericDataType TypeDescription { get; set; }
        public int ValueRank { get; set; } = ValueRanks.Scalar;
        public bool IsOptional { get; set; }
        public override string ToString() => Name;
    }

    public class GenericStructureDataType : GenericDataType
    {
        private readonly List<GenericStructureDataTypeField> m_fields = new List<GenericStructureDataTypeField>();

        public GenericStructureDataType(QualifiedName name, ExpandedNodeId typeId, ExpandedNodeId binaryEncodingId)
            : base(name, typeId, GenericDataTypeClass.Structured, BuiltInType.ExtensionObject) { BinaryEncodingId = binaryEncodingId; }
        public GenericStructureDataType(System.Xml.XmlQualifiedName name, ExpandedNodeId typeId, ExpandedNodeId binaryEncodingId)
            : base(name, typeId, GenericDataTypeClass.Structured, BuiltInType.ExtensionObject) { BinaryEncodingId = binaryEncodingId; }

        public ExpandedNodeId BinaryEncodingId { get; set; }
        public ExpandedNodeId XmlEncodingId { get; set; }
        public ExpandedNodeId BinaryEncodingNodeId { get => BinaryEncodingId; set => BinaryEncodingId = value; }
        public ExpandedNodeId XmlEncodingNodeId { get => XmlEncodingId; set => XmlEncodingId = value; }
        public StructureType StructureType { get; set; }
        public int Count => m_fields.Count;
        public GenericStructureDataTypeField this[int index] => m_fields[index];
        /// <summary>The field names, in order.</summary>
        public List<string> Fields => m_fields.Select(f => f.Name).ToList();
        public int IndexOf(string name) => m_fields.FindIndex(f => f.Name == name);

        public void AddField(string name, GenericDataType typeDescription, int valueRank, bool isOptional = false)
            => m_fields.Add(new GenericStructureDataTypeField { Name = name, TypeDescription = typeDescription, ValueRank = valueRank, IsOptional = isOptional });
    }

    /// <summary>A value of a GenericStructureDataType: one Variant a field, each starting at its type's default.</summary>
    public class GenericEncodeableObject : IEncodeable, ICloneable
    {
        private readonly Variant[] m_values;

        public GenericEncodeableObject(GenericStructureDataType typeDefinition)
        {
            TypeDefinition = typeDefinition ?? throw new ArgumentNullException(nameof(typeDefinition));
            m_values = new Variant[typeDefinition.Count];
            for (int ii = 0; ii < m_values.Length; ii++) m_values[ii] = DefaultValue(typeDefinition[ii]);
        }

        public GenericStructureDataType TypeDefinition { get; }
        public ExpandedNodeId TypeId => TypeDefinition.TypeId;
        public ExpandedNodeId BinaryEncodingId => TypeDefinition.BinaryEncodingId;
        public ExpandedNodeId XmlEncodingId => TypeDefinition.XmlEncodingId;

        public Variant this[int index] { get => m_values[index]; set => m_values[index] = value; }
        public Variant this[string name]
        {
            get => m_values[IndexOrThrow(name)];
            set => m_values[IndexOrThrow(name)] = value;
        }
        private int IndexOrThrow(string name) { int i = TypeDefinition.IndexOf(name); if (i < 0) throw new ArgumentException("No field " + name + "."); return i; }

        private static Variant DefaultValue(GenericStructureDataTypeField field)
        {
            var type = field.TypeDescription;
            var builtIn = type?.TypeClass == GenericDataTypeClass.Structured ? BuiltInType.ExtensionObject : type?.BuiltInType ?? BuiltInType.Variant;
            if (field.ValueRank >= 0) return new Variant(null, new TypeInfo(builtIn, field.ValueRank));
            if (type is GenericStructureDataType s) return new Variant(new GenericEncodeableObject(s), new TypeInfo(BuiltInType.ExtensionObject, ValueRanks.Scalar));
            return new Variant(DefaultOf(builtIn), new TypeInfo(builtIn, ValueRanks.Scalar));
        }

        internal static object DefaultOf(BuiltInType type)
        {
            switch (type)
            {
                case BuiltInType.Boolean: return false;
                case BuiltInType.SByte: return (sbyte)0;
                case BuiltInType.Byte: return (byte)0;
                case BuiltInType.Int16: return (short)0;
                case BuiltInType.UInt16: return (ushort)0;
                case BuiltInType.Int32: case BuiltInType.Enumeration: return 0;
                case BuiltInType.UInt32: return 0u;
                case BuiltInType.Int64: return 0L;
                case BuiltInType.UInt64: return 0UL;
                case BuiltInType.Float: return 0f;
                case BuiltInType.Double: return 0d;
                case BuiltInType.DateTime: return DateTime.MinValue;
                case BuiltInType.Guid: return Guid.Empty;
                case BuiltInType.StatusCode: return new StatusCode(StatusCodes.Good);
                case BuiltInType.NodeId: return NodeId.Null;
                default: return null;
            }
        }

        public object Clone()
        {
            var copy = new GenericEncodeableObject(TypeDefinition);
            for (int ii = 0; ii < m_values.Length; ii++) copy.m_values[ii] = m_values[ii];
            return copy;
        }

        public static implicit operator Variant(GenericEncodeableObject value)
            => value == null ? Variant.Null : new Variant(new ExtensionObject(value.BinaryEncodingId ?? value.TypeId, value), new TypeInfo(BuiltInType.ExtensionObject, ValueRanks.Scalar));

        /// <summary>Decodes an OPC UA binary body (Part 6) of the type.</summary>
        public static GenericEncodeableObject Decode(GenericStructureDataType type, byte[] body)
        {
            using (var reader = new BinaryReader(new MemoryStream(body)))
                return Decode(type, reader);
        }

        private static GenericEncodeableObject Decode(GenericStructureDataType type, BinaryReader reader)
        {
            var value = new GenericEncodeableObject(type);
            // Only StructureWithOptionalFields reads an encoding mask here. In OPC UA binary
            // encoding a union body starts with a UInt32 switch field naming the one field that
            // follows, but this stub reads a union as if every field were present.
            uint mask = type.StructureType == StructureType.StructureWithOptionalFields ? reader.ReadUInt32() : uint.MaxValue;
            int optional = 0;
            for (int ii = 0; ii < type.Count; ii++)
            {
                var field = type[ii];
                if (field.IsOptional && (mask & (1u << optional++)) == 0) { value.m_values[ii] = Variant.Null; continue; }
                if (field.ValueRank >= 0)
                {
                    // OPC UA binary encoding uses a length of -1 for a null array, but this stub
                    // turns it into an empty array instead of a null value.
                    int length = reader.ReadInt32();
                    var items = new List<object>();
                    for (int jj = 0; jj < length; jj++) items.Add(ReadField(field.TypeDescription, reader));
                    value.m_values[ii] = ToArray(field.TypeDescription, items);
                }
                else value.m_values[ii] = new Variant(ReadField(field.TypeDescription, reader), new TypeInfo(field.TypeDescription is GenericStructureDataType ? BuiltInType.ExtensionObject : field.TypeDescription.BuiltInType, ValueRanks.Scalar));
            }
            return value;
        }

        private static Variant ToArray(GenericDataType type, List<object> items)
        {
            if (type is GenericStructureDataType)
                return new Variant(items.Select(o => new ExtensionObject(((GenericEncodeableObject)o).BinaryEncodingId, o)).ToArray(), new TypeInfo(BuiltInType.ExtensionObject, ValueRanks.OneDimension));
            var clr = DefaultOf(type.BuiltInType)?.GetType() ?? (type.BuiltInType == BuiltInType.String ? typeof(string) : typeof(object));
            var array = Array.CreateInstance(clr, items.Count);
            for (int ii = 0; ii < items.Count; ii++) array.SetValue(items[ii], ii);
            return new Variant(array, new TypeInfo(type.BuiltInType, ValueRanks.OneDimension));
        }

        private static object ReadField(GenericDataType type, BinaryReader reader)
        {
            if (type is GenericStructureDataType s) return Decode(s, reader);
            switch (type.BuiltInType)
            {
                case BuiltInType.Boolean: return reader.ReadByte() != 0;
                case BuiltInType.SByte: return reader.ReadSByte();
                case BuiltInType.Byte: return reader.ReadByte();
                case BuiltInType.Int16: return reader.ReadInt16();
                case BuiltInType.UInt16: return reader.ReadUInt16();
                case BuiltInType.Int32: case BuiltInType.Enumeration: return reader.ReadInt32();
                case BuiltInType.UInt32: return reader.ReadUInt32();
                case BuiltInType.Int64: return reader.ReadInt64();
                case BuiltInType.UInt64: return reader.ReadUInt64();
                case BuiltInType.Float: return reader.ReadSingle();
                case BuiltInType.Double: return reader.ReadDouble();
                case BuiltInType.String: { var b = ReadBytes(reader); return b == null ? null : Encoding.UTF8.GetString(b); }
                case BuiltInType.ByteString: return ReadBytes(reader);
                // The value counts 100 ns ticks since 1601 UTC, and zero or less gives
                // DateTime.MinValue as OPC UA binary encoding does. This stub does not map the
                // largest values to DateTime.MaxValue, so FromFileTimeUtc throws for ticks past
                // the year 9999, such as Int64.MaxValue.
                case BuiltInType.DateTime: { long t = reader.ReadInt64(); return t <= 0 ? DateTime.MinValue : DateTime.FromFileTimeUtc(t); }
                case BuiltInType.Guid: return new Guid(reader.ReadBytes(16));
                case BuiltInType.StatusCode: return new StatusCode(reader.ReadUInt32());
                // OPC UA binary encoding defines the other built-in types, such as NodeId,
                // ExpandedNodeId, QualifiedName, LocalizedText, ExtensionObject, DataValue and
                // Variant, but this stub throws BadDecodingError for them.
                default: throw new StatusException(StatusCodes.BadDecodingError, "Fields of type {0} are not decoded here.", type.BuiltInType);
            }
        }

        private static byte[] ReadBytes(BinaryReader reader)
        {
            int length = reader.ReadInt32();
            return length < 0 ? null : reader.ReadBytes(length);
        }
    }
}
