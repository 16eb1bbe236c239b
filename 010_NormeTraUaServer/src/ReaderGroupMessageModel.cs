#region Using Directives
using NormeTra.UaBase;
#endregion

#pragma warning disable 1591

namespace NormeTra.UaServer
{
    /// <summary>
    /// Stores an instance of the ReaderGroupMessageType ObjectType.
    /// </summary>
    [UaTypeDefinition(
        NodeId = UaBase.ObjectTypes.ReaderGroupMessageType,
        NamespaceUri = Namespaces.OpcUa)]
    public class ReaderGroupMessageModel : BaseObjectModel
    {
        #region Constructors
        /// <summary>
        /// Initializes object with default values.
        /// </summary>
        public ReaderGroupMessageModel() : this(null, null)
        {
        }

        /// <summary>
        /// Initializes the node from a template.
        /// </summary>
        public ReaderGroupMessageModel(ReaderGroupMessageModel template, DummyArgument dummy = null) : base(template)
        {
        }
        #endregion

        /// <summary>
        /// Gets the data type that represents the current state of the object.
        /// </summary>
        internal virtual ReaderGroupMessageDataType ToDataType()
        {
            // Virtual. This type returns null, so callers get no data type unless an override
            // supplies one.
            return null;
        }
    }
}
