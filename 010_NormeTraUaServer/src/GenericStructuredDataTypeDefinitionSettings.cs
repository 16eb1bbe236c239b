/*
 * Adds what is needed to publish a structured data type: its supertype id, its encoding ids and a
 * StructureDefinitionDataType built from its fields. CreateSubtype derives a new definition that
 * links back to this one and copies its fields and structure kind. SuperTypeId is always computed
 * from SuperType or the structure kind.
 */
using System;
using NormeTra.UaBase;

namespace NormeTra.UaServer;

public class GenericStructuredDataTypeDefinitionSettings : GenericStructuredDataTypeDefinition,
    IStructureDefinitionSettings
{
    /// <summary>
    /// Throws ArgumentNullException for a null name or id. The subtype keeps this definition's
    /// StructureType and starts with each of its current fields, added in order.
    /// </summary>
    public GenericStructuredDataTypeDefinitionSettings CreateSubtype(string name, NodeId dataTypeId)
    {
        if (name == null)
        {
            throw new ArgumentNullException(nameof(name));
        }

        if (dataTypeId == null)
        {
            throw new ArgumentNullException(nameof(dataTypeId));
        }

        var subtype = new GenericStructuredDataTypeDefinitionSettings
        {
            Name = name,
            DataTypeId = dataTypeId,
            SuperType = this,
            StructureType = StructureType
        };

        foreach (var field in Fields)
        {
            subtype.AddField(field);
        }

        return subtype;
    }

    public StructureType Type => StructureType;

    public NodeId SuperTypeId
    {
        get
        {
            // A linked supertype wins; otherwise union kinds report the Union id and every other
            // kind reports the Structure id.
            if (SuperType != null)
            {
                return SuperType.DataTypeId;
            }

            return StructureType switch
            {
                StructureType.Union or StructureType.UnionWithSubtypedValues => DataTypeIds.Union,
                _ => DataTypeIds.Structure
            };
        }

        set
        {
            // Only checks the value against a linked supertype and throws on a mismatch; the
            // getter still derives the result.
            if (SuperType != null && SuperType.DataTypeId != value)
            {
                throw new ArgumentException("SuperTypeId not correct");
            }
        }
    }

    public DataTypeNode DataTypeNode { get; set; }

    /// <summary>
    /// Builds a new collection on every read, so changes to the returned list do not reach Fields.
    /// </summary>
    StructureFieldDataSettingsCollection IStructureDefinitionSettings.Fields
    {
        get
        {
            var fieldDataSettingsList = new StructureFieldDataSettingsCollection();
            foreach (var @field in Fields)
            {
                fieldDataSettingsList.Add(@field);
            }

            return fieldDataSettingsList;
        }
    }

    public ExtensionObject ToExtensionObject(RequestEncoding messageEncoding)
    {
        var structureFields = new StructureFieldDataTypeCollection();
        foreach (var field in Fields)
        {
            structureFields.Add(field);
        }

        // Xml and Json pick their own encoding id; any other encoding keeps the binary id.
        var id = BinaryEncodingId;
        if (messageEncoding == RequestEncoding.Xml)
        {
            id = XmlEncodingId;
        }
        else if (messageEncoding == RequestEncoding.Json)
        {
            id = JsonEncodingId;
        }

        var definition = new StructureDefinitionDataType
        {
            BaseDataType = SuperTypeId,
            StructureType = StructureType,
            Fields = structureFields,
            DefaultEncodingId = id
        };
        return new ExtensionObject(definition);
    }

    NodeId IStructureDefinitionSettings.BinaryEncodingId => BinaryEncodingId;

    NodeId IStructureDefinitionSettings.XmlEncodingId => XmlEncodingId;
}
