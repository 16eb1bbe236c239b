using NormeTra.UaServer;
using NormeTra.UaBase;

namespace NormeTra.UaServer
{
    /// <summary>
    /// Defines an extension field of a PublishedDataSet.
    /// </summary>
    public class ExtensionFieldModel : BaseDataVariableModel
    {
        /// <summary>
        /// Gets or sets the id of the node.
        /// </summary>
        [UaInstanceDeclaration(AttributeId = global::NormeTra.UaBase.Attributes.NodeId, IsAttribute = true)]
        public NodeId NodeId { get; set; }

        /// <summary>
        /// Gets the key of the extension field.
        /// </summary>
        public QualifiedName Key { get; }

        /// <summary>
        /// Creates a new ExtensionFieldModel.
        /// </summary>
        /// <param name="key">The key.</param>
        /// <param name="value">The value.</param>
        public ExtensionFieldModel(QualifiedName key, object value)
        {
            // The key is not checked for null.
            Key = key;
            Value = value;
        }

        /// <summary>
        /// Creates a new ExtensionFieldModel.
        /// </summary>
        /// <param name="key">The key.</param>
        /// <param name="value">The value.</param>
        public ExtensionFieldModel(QualifiedName key, Variant value)
            : this(key, value.Value)
        {
        }
    }
}
