/*
 * Adds a SuperTypeId to a simple data type definition. When none is assigned, it falls back to a
 * NodeId whose numeric identifier is the built-in type's enum value; assigning null brings the
 * fallback back.
 */
using NormeTra.UaBase;

namespace NormeTra.UaServer;

public class GenericSimpleDataTypeDefinitionSettings(
    string name,
    NodeId dataTypeId,
    BuiltInType builtInType) : GenericSimpleDataTypeDefinition(name, dataTypeId, builtInType)
{
    private NodeId m_superTypeId;

    public NodeId SuperTypeId
    {
        get
        {
            if (m_superTypeId != null)
            {
                return m_superTypeId;
            }

            return new NodeId((uint)BuiltInType);
        }

        set => m_superTypeId = value;
    }
}
