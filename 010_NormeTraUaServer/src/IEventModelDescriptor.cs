namespace NormeTra.UaServer;

#region EventPostProcessing
/// <summary>
/// An interface for attribute wrappers.
/// </summary>
internal interface IEventModelDescriptor : IModelDescriptor
{
    #region Abstract Methods
    /// <summary>
    /// Subscribes to attribute changes.
    /// </summary>
    /// <param name="onNext">The callback invoked when the value changes.</param>
    IDisposable SubscribeEventRaised(Action<object> onNext);
    #endregion
}
#endregion
