namespace NormeTra.UaServer;

#region AttributeModelDescriptor<T> Class
/// <summary>
/// An interface for attribute wrappers.
/// </summary>
internal interface IAttributeModelDescriptor : IModelDescriptor
{
    #region Public Properties
    /// <summary>
    /// Gets the initialization mode for the model.
    /// </summary>
    /// <value>
    /// The initialization mode.
    /// </value>
    InitMode InitMode { get; }

    /// <summary>
    /// Gets the bind mode for the model.
    /// </summary>
    /// <value>
    /// The bind mode.
    /// </value>
    BindMode BindMode { get; }

    /// <summary>
    /// The identifier for the attribute.
    /// </summary>
    uint AttributeId { get; }

    /// <summary>
    /// Gets or sets the value.
    /// </summary>
    /// <value>
    /// The value.
    /// </value>
    DataValue Value { get; set; }
    #endregion

    #region Abstract Methods
    /// <summary>
    /// Subscribes to attribute changes.
    /// </summary>
    /// <param name="onNext">The callback invoked when the value changes.</param>
    IDisposable SubscribeValueChanged(Action<DataValue> onNext);
    #endregion
}
#endregion
