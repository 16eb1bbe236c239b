/*
 * Exposes a generic enumeration definition as enum definition settings. The interface Fields
 * property copies the definition's fields into a fresh EnumFieldCollection on every read, and
 * ToExtensionObject wraps that copy in an EnumDefinitionDataType.
 */
using NormeTra.UaBase;

namespace NormeTra.UaServer;

public class GenericEnumerationDataTypeDefinitionSettings : GenericEnumerationDataTypeDefinition,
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
