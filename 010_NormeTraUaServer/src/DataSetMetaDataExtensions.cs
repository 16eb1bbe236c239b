/*
 * Checks data set metadata before use: null metadata is rejected as a configuration error, and a
 * field whose built-in type is ExtensionObject is rejected as not supported.
 */
using NormeTra.UaBase;

namespace NormeTra.UaServer
{
    internal class DataSetMetaDataExtensions
    {
        public static void Validate(DataSetMetaDataType metaData)
        {
            if (metaData == null)
            {
                throw new StatusException(StatusCodes.BadConfigurationError, "The meta data may not be null.");
            }

            foreach (var field in metaData.Fields)
            {
                if (field.BuiltInType == (byte)BuiltInType.ExtensionObject)
                {
                    throw new StatusException(StatusCodes.BadNotSupported, "Structured fields are not supported.");
                }
            }
        }
    }
}
