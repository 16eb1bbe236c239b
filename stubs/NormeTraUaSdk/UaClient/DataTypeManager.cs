// Stand-in for the OPC UA SDK client's DataTypeManager: loads a structured data type from the
// server (its DataTypeDefinition attribute, fields resolved recursively) and turns an
// ExtensionObject read from the server into a GenericEncodeableObject.
using System;
using System.Collections.Generic;
using NormeTra.UaBase;

namespace NormeTra.UaClient
{
    public class DataTypeManager
    {
        private readonly Session m_session;
        private readonly Dictionary<ExpandedNodeId, GenericStructureDataType> m_types = new Dictionary<ExpandedNodeId, GenericStructureDataType>();

        public DataTypeManager(Session session) { m_session = session ?? throw new ArgumentNullException(nameof(session)); }

        /// <summary>The structure of the data type (encodingName and recursive are kept for the callers; fields are always resolved).</summary>
        public GenericStructureDataType NewTypeFromDataType(ExpandedNodeId dataTypeId, string encodingName, bool recursive)
        {
            lock (m_types)
            {
                if (m_types.TryGetValue(dataTypeId, out var known)) return known;
            }
            var nodeId = dataTypeId.ToNodeId(m_session.NamespaceUris) ?? throw new StatusException(StatusCodes.BadNodeIdUnknown, "Namespace of {0} is not on the server.", dataTypeId);
            var values = m_session.Read(new List<ReadValueId>
            {
                new ReadValueId { NodeId = nodeId, AttributeId = Attributes.BrowseName },
                new ReadValueId { NodeId = nodeId, AttributeId = Attributes.DataTypeDefinition }
            }, 0, TimestampsToReturn.Neither, null);
            if (values[1].StatusCode.IsBad()) throw new StatusException(values[1].StatusCode);
            var definition = (values[1].Value as ExtensionObject)?.Body as StructureDefinition ?? values[1].Value as StructureDefinition
                ?? throw new StatusException(StatusCodes.BadDataTypeIdUnknown, "{0} is not a structured data type.", dataTypeId);
            var name = values[0].Value as QualifiedName ?? new QualifiedName(dataTypeId.ToString());
            var encoding = definition.DefaultEncodingId != null ? new ExpandedNodeId(definition.DefaultEncodingId) : null;
            var type = new GenericStructureDataType(name, dataTypeId, encoding) { StructureType = definition.StructureType };
            foreach (var field in definition.Fields)
            {
                var fieldType = field.DataType;
                GenericDataType description = fieldType != null && fieldType.NamespaceIndex == 0 && fieldType.IdType == IdType.Numeric && (uint)fieldType.Identifier <= 29
                    ? GenericDataType.FromBuiltInType((BuiltInType)(uint)fieldType.Identifier)
                    : NewTypeFromDataType(fieldType.ToExpandedNodeId(m_session.NamespaceUris), encodingName, recursive);
                type.AddField(field.Name, description, field.ValueRank, field.IsOptional);
            }
            lock (m_types)
            {
                m_types[dataTypeId] = type;
                if (encoding != null) m_types[encoding] = type;
            }
            return type;
        }

        /// <summary>The generic value of a structure the server sent: kept as is when already decoded, else decoded from its binary body by the type of its encoding id.</summary>
        public GenericEncodeableObject ParseValue(ExtensionObject value)
        {
            if (value == null) throw new ArgumentNullException(nameof(value));
            if (value.Body is GenericEncodeableObject generic) return generic;
            if (!(value.Body is byte[] body)) throw new StatusException(StatusCodes.BadDecodingError, "The value is no binary structure.");
            GenericStructureDataType type;
            lock (m_types)
            {
                if (!m_types.TryGetValue(value.TypeId, out type))
                    throw new StatusException(StatusCodes.BadDataTypeIdUnknown, "The encoding {0} belongs to no loaded data type.", value.TypeId);
            }
            return GenericEncodeableObject.Decode(type, body);
        }
    }
}
