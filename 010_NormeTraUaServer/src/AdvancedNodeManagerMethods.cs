namespace NormeTra.UaServer;

#region Enumeration
/// <summary>
/// A set of flags used to specify which methods are implemented/allowed in an AdvancedNodeManager.
/// </summary>
[Flags]
public enum AdvancedNodeManagerMethods
{
    /// <summary>
    /// A get metadata method is implemented.
    /// </summary>
    GetNodeMetadata = 1 << 0,

    /// <summary>
    /// A get node attributes method is implemented.
    /// </summary>
    GetNodeAttributes = 1 << 1,

    /// <summary>
    /// A read attribute method is implemented.
    /// </summary>
    ReadAttribute = 1 << 2,

    /// <summary>
    /// A read value method using a component name is implemented.
    /// </summary>
    ReadValueWithName = 1 << 3,

    /// <summary>
    /// A read value method using a browse path is implemented.
    /// </summary>
    ReadValueWithPath = 1 << 4,

    /// <summary>
    /// A write attribute method is implemented.
    /// </summary>
    WriteAttribute = 1 << 5,

    /// <summary>
    /// A write value method using a component name is implemented.
    /// </summary>
    WriteValueWithName = 1 << 6,

    /// <summary>
    /// A write value method using a browse path is implemented.
    /// </summary>
    WriteValueWithPath = 1 << 7
}
#endregion
