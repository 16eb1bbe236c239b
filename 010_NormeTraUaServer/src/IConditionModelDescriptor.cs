namespace NormeTra.UaServer;

/// <summary>
/// An interface for condition wrappers.
/// </summary>
internal interface IConditionModelDescriptor : IModelDescriptor
{
    #region Public Properties
    /// <summary>
    /// Gets the condition.
    /// </summary>
    /// <value>
    /// The condition.
    /// </value>
    ICondition Condition { get; }
    #endregion
}
