namespace NormeTra.UaServer;

/// <summary>
/// A node manager that provides direct access to node metadata, attributes and values.
/// </summary>
public interface IAdvancedNodeManager
{
    /// <summary>
    /// Gets the methods supported by the node manager.
    /// </summary>
    AdvancedNodeManagerMethods SupportedMethods { get; }

    /// <summary>
    /// Returns the metadata for a node.
    /// </summary>
    /// <param name="context">The context.</param>
    /// <param name="browseHandle">The browse handle.</param>
    /// <param name="fieldsToReturn">The fields to return.</param>
    /// <param name="nodeClassFilter">The node class filter.</param>
    /// <returns>The node metadata.</returns>
    NodeMetadata GetNodeMetadata(RequestContext context, BrowseHandle browseHandle, NodeMetadataMask fieldsToReturn, NodeClass nodeClassFilter);

    /// <summary>
    /// Returns the attributes of a node.
    /// </summary>
    /// <param name="context">The context.</param>
    /// <param name="browseHandle">The browse handle.</param>
    /// <param name="expectedNodeClass">The expected node class.</param>
    /// <returns>The node.</returns>
    Node GetNodeAttributes(RequestContext context, BrowseHandle browseHandle, NodeClass expectedNodeClass);

    /// <summary>
    /// Reads an attribute of a node.
    /// </summary>
    /// <param name="context">The context.</param>
    /// <param name="nodeHandle">The node handle.</param>
    /// <returns>The attribute value.</returns>
    DataValue ReadAttribute(RequestContext context, NodeAttributeHandle nodeHandle);

    /// <summary>
    /// Reads the value of a component identified by its name.
    /// </summary>
    /// <typeparam name="T">The type of the value.</typeparam>
    /// <param name="context">The context.</param>
    /// <param name="nodeHandle">The node handle.</param>
    /// <param name="componentName">The component name.</param>
    /// <param name="defaultValue">The value returned if the value is not available.</param>
    /// <returns>The value.</returns>
    T ReadValue<T>(RequestContext context, NodeAttributeHandle nodeHandle, QualifiedName componentName, T defaultValue);

    /// <summary>
    /// Reads the value of a component identified by a browse path.
    /// </summary>
    /// <typeparam name="T">The type of the value.</typeparam>
    /// <param name="context">The context.</param>
    /// <param name="nodeHandle">The node handle.</param>
    /// <param name="browsePath">The browse path.</param>
    /// <param name="defaultValue">The value returned if the value is not available.</param>
    /// <returns>The value.</returns>
    T ReadValue<T>(RequestContext context, NodeAttributeHandle nodeHandle, QualifiedName[] browsePath, T defaultValue);

    /// <summary>
    /// Writes an attribute of a node.
    /// </summary>
    /// <param name="context">The context.</param>
    /// <param name="nodeHandle">The node handle.</param>
    /// <param name="valueToWrite">The value to write.</param>
    /// <returns>The operation status code, or null.</returns>
    StatusCode? WriteAttribute(RequestContext context, NodeAttributeHandle nodeHandle, Variant valueToWrite);

    /// <summary>
    /// Writes the value of a component identified by its name.
    /// </summary>
    /// <param name="context">The context.</param>
    /// <param name="nodeHandle">The node handle.</param>
    /// <param name="componentName">The component name.</param>
    /// <param name="valueToWrite">The value to write.</param>
    /// <returns>The operation status code.</returns>
    StatusCode WriteValue(RequestContext context, NodeAttributeHandle nodeHandle, QualifiedName componentName, Variant valueToWrite);

    /// <summary>
    /// Writes the value of a component identified by a browse path.
    /// </summary>
    /// <param name="context">The context.</param>
    /// <param name="nodeHandle">The node handle.</param>
    /// <param name="browsePath">The browse path.</param>
    /// <param name="valueToWrite">The value to write.</param>
    /// <returns>The operation status code.</returns>
    StatusCode WriteValue(RequestContext context, NodeAttributeHandle nodeHandle, QualifiedName[] browsePath, Variant valueToWrite);
}
