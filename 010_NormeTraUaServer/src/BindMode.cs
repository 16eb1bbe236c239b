namespace NormeTra.UaServer;

#region BindMode Enumeration
/// <summary>
/// Stores the modes used to initialize a object model when it is created.
/// </summary>
public enum BindMode
{
    /// <summary>
    /// Bind the node to the property value but update NOTHING.
    /// </summary>
    None,

    /// <summary>
    /// Bind the node to the property value and update value or access level of the node when the value of the property changes.
    /// </summary>
    FromModelToNode,

    /// <summary>
    /// Bind the node to the property value and update the value or access level of the node when the value of the property changes. However, if a new value is written to the node, the property will also be updated.
    /// </summary>
    TwoWay,

    /// <summary>
    /// The node takes no updates from the model and the model none from the node (attributes the model may not write).
    /// </summary>
    OneWay
}
#endregion
