/*
 * Exposes a generic option set definition as enum definition settings, passing the length through
 * to the base. Like the enumeration variant, each read of Fields builds a new EnumFieldCollection,
 * and ToExtensionObject encodes the fields as an EnumDefinitionDataType.
 */
using NormeTra.UaBase;

namespace NormeTra.UaServer;

public class GenericOptionSetDataTypeDefinitionSettings(GenericOptionSetDataTypeDefinition.Length length) :
    GenericOptionSetDataTypeDefinition(length),
    IEnumDefinitionSettings
{
    EnumFieldCollection IEnumDefinitionSettings.Fields
    {
        get
        {
            var enumFieldCollection = new EnumFieldCollection();

            foreach (var @field in Fields)
            {
                enumFieldCollection.Add(@field);
            }

            return enumFieldCollection;
        }
    }

    public ExtensionObject ToExtensionObject(RequestEncoding messageEncoding)
    {
        var enumerationDataType = new EnumDefinitionDataType
        {
            Fields = ((IEnumDefinitionSettings)this).Fields
        };
        return new ExtensionObject(enumerationDataType);
    }
}
