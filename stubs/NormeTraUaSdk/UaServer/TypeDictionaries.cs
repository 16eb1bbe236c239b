// Stand-in for the OPC UA SDK's run-time data type pieces the server's type dictionaries use:
// the generic enumerated type (GenericEnumeratedDataType), the encodeable factory of a message
// context that maps encoding ids to generic structures, the DataEncoding of a read value
// (EncodeableObject.ApplyDataEncoding, Part 4 7.22), the StructureDefinitionSettings a
// structured data type node carries and the definition settings a generic type's node is made with.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using NormeTra.UaServer;

namespace NormeTra.UaBase
{
    /// <summary>One named value of an enumeration.</summary>
    public class GenericEnumeratedValue
    {
        public GenericEnumeratedValue(string name, int value) { Name = name; Value = value; }
        public string Name { get; private set; }
        public int Value { get; private set; }
    }

    /// <summary>An enumeration described at run time: its named values, in order.</summary>
    public class GenericEnumeratedDataType : GenericDataType, IEnumerable<GenericEnumeratedValue>
    {
        private readonly List<GenericEnumeratedValue> m_values = new List<GenericEnumeratedValue>();

        public GenericEnumeratedDataType(System.Xml.XmlQualifiedName name, ExpandedNodeId typeId)
            : base(name, typeId, GenericDataTypeClass.Enumeration, BuiltInType.Int32) { }

        public void Add(string name, int value) => m_values.Add(new GenericEnumeratedValue(name, value));

        public IEnumerator<GenericEnumeratedValue> GetEnumerator() => m_values.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    /// <summary>The structures a message context knows by their data type and encoding ids.</summary>
    public class EncodeableFactory
    {
        private readonly Dictionary<ExpandedNodeId, GenericStructureDataType> m_types = new Dictionary<ExpandedNodeId, GenericStructureDataType>();

        public void AddGenericDataTypeMapping(GenericStructureDataType dataType)
        {
            if (dataType == null) throw new ArgumentNullException(nameof(dataType));
            lock (m_types)
            {
                foreach (var id in new[] { dataType.TypeId, dataType.BinaryEncodingId, dataType.XmlEncodingId })
                    if (!ExpandedNodeId.IsNullNodeId(id)) m_types[id] = dataType;
            }
        }

        public bool TryGetGenericDataType(ExpandedNodeId id, out GenericStructureDataType dataType)
        {
            lock (m_types) return m_types.TryGetValue(id, out dataType);
        }
    }

    public static class EncodeableObject
    {
        /// <summary>
        /// Sets the encoding a structured value is to be returned in: none keeps it, "Default Binary"
        /// or "Default XML" sets the encoding id of each structure; a value that is not a
        /// structure gives BadDataEncodingInvalid, another name or a structure without that
        /// encoding BadDataEncodingUnsupported.
        /// </summary>
        public static StatusCode ApplyDataEncoding(MessageContext context, QualifiedName dataEncoding, ref object value)
        {
            if (dataEncoding == null || string.IsNullOrEmpty(dataEncoding.Name)) return StatusCodes.Good;
            bool binary = dataEncoding.NamespaceIndex == 0 && dataEncoding.Name == "Default Binary";
            bool xml = dataEncoding.NamespaceIndex == 0 && dataEncoding.Name == "Default XML";
            if (value is Variant variant) value = variant.Value;

            IEnumerable<ExtensionObject> structures;
            if (value is ExtensionObject single) structures = new[] { single };
            else if (value is IEncodeable encodeable) { value = single = new ExtensionObject(encodeable); structures = new[] { single }; }
            else if (value is IEnumerable<ExtensionObject> many) structures = many;
            else return StatusCodes.BadDataEncodingInvalid;
            if (!binary && !xml) return StatusCodes.BadDataEncodingUnsupported;

            foreach (var structure in structures)
            {
                if (structure == null) continue;
                var body = structure.Body as IEncodeable;
                ExpandedNodeId encodingId = body == null ? null : binary ? body.BinaryEncodingId : body.XmlEncodingId;
                if (body == null && context?.Factory != null && structure.TypeId != null && context.Factory.TryGetGenericDataType(structure.TypeId, out var type))
                {
                    encodingId = binary ? type.BinaryEncodingId : type.XmlEncodingId;
                    if (!binary && structure.Body is byte[]) encodingId = null;
                }
                if (ExpandedNodeId.IsNullNodeId(encodingId)) return StatusCodes.BadDataEncodingUnsupported;
                structure.TypeId = encodingId;
            }
            return StatusCodes.Good;
        }
    }
}

namespace NormeTra.UaServer
{
    public static class GenericDataTypeDefinitions
    {
        /// <summary>The definition settings of a generic type's node, with ids of the given table: the fields of a structure or of an enumeration; null for simple types.</summary>
        public static IDataTypeDefinitionSettings DataTypeDefinition(this GenericDataType dataType, NamespaceTable namespaceUris)
        {
            if (dataType is GenericStructureDataType structure)
            {
                var settings = new StructureDefinitionSettings
                {
                    Type = structure.StructureType,
                    BinaryEncodingId = structure.BinaryEncodingId?.ToNodeId(namespaceUris),
                    XmlEncodingId = structure.XmlEncodingId?.ToNodeId(namespaceUris)
                };
                for (int ii = 0; ii < structure.Count; ii++)
                    settings.Fields.Add(new StructureFieldDataSettings
                    {
                        Name = structure[ii].Name,
                        DataType = structure[ii].TypeDescription?.TypeId?.ToNodeId(namespaceUris) ?? DataTypeIds.BaseDataType,
                        ValueRank = structure[ii].ValueRank,
                        IsOptional = structure[ii].IsOptional
                    });
                return settings;
            }
            if (dataType is GenericEnumeratedDataType enumeration)
            {
                var settings = new GenericEnumerationDataTypeDefinitionSettings { Name = enumeration.Name?.Name, DataTypeId = enumeration.TypeId?.ToNodeId(namespaceUris) };
                foreach (var value in enumeration)
                    settings.AddField(new GenericEnumerationField { Name = value.Name, Value = value.Value, DisplayName = value.Name });
                return settings;
            }
            return null;
        }
    }

    /// <summary>The definition settings of a structured data type node: its supertype, encodings and fields.</summary>
    public class StructureDefinitionSettings : IStructureDefinitionSettings
    {
        public DataTypeNode DataTypeNode { get; set; }
        public NodeId SuperTypeId { get; set; }
        /// <summary>The node manager that resolves the type's encodings and fields.</summary>
        public IDefinitionHelper DefinitionHelper { get; set; }
        public StructureType Type { get; set; }
        public NodeId BinaryEncodingId { get; set; }
        public NodeId XmlEncodingId { get; set; }
        public StructureFieldDataSettingsCollection Fields { get; } = new StructureFieldDataSettingsCollection();
    }
}
