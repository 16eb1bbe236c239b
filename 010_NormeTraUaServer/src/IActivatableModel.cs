namespace NormeTra.UaServer;

/// <summary>
/// A model that can be activated and deactivated.
/// </summary>
public interface IActivatableModel
{
    /// <summary>
    /// Activates the model.
    /// </summary>
    /// <param name="context">The context.</param>
    void ActivateModel(RequestContext context);

    /// <summary>
    /// Deactivates the model.
    /// </summary>
    void DeactivateModel();
}
