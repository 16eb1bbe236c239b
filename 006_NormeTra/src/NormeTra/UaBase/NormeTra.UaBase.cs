/*
 * Declares a browse direction enum that data contract serialization writes under the OPC UA types
 * namespace.
 */
namespace NormeTra.UaBase
{
    [System.Runtime.Serialization.DataContractAttribute(Namespace="http://opcfoundation.org/UA/2008/02/Types.xsd")]
    public enum BrowseDirection
    {
        /// <summary>
        /// Each serialized name joins the member name and its number, so Forward is written as
        /// Forward_0 rather than 0.
        /// </summary>
        [System.Runtime.Serialization.EnumMemberAttribute(Value="Forward_0")]
        Forward = 0,
        [System.Runtime.Serialization.EnumMemberAttribute(Value="Inverse_1")]
        Inverse = 1,
        [System.Runtime.Serialization.EnumMemberAttribute(Value="Both_2")]
        Both = 2,
        [System.Runtime.Serialization.EnumMemberAttribute(Value="Invalid_3")]
        Invalid = 3,
    }
}
