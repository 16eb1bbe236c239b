namespace NormeTra.UaServer;

/// <summary>
/// Stores the autoacknowledge options.
/// </summary>
public enum AutoAcknowledgeMode
{
    /// <summary>
    /// No auto acknowledge.
    /// </summary>
    None,
    /// <summary>
    /// Auto acknowledge when the condition becomes active.
    /// </summary>
    OnActivate,
    /// <summary>
    /// Auto acknowledge when the condition becomes inactive.
    /// </summary>
    OnInactivate
}

/// <summary>
/// Stores the confirmed state reset options.
/// </summary>
public enum ConfirmedStateResetMode
{
    /// <summary>
    /// Confirmed state is reset when ResetAcked is called.
    /// </summary>
    OnResetAcked,
    /// <summary>
    /// Confirmed state is reset when Acknowledge is called.
    /// </summary>
    OnAcknowledge,
    /// <summary>
    /// Confirmed state is never reset.
    /// </summary>
    None,
    /// <summary>
    /// Confirmed state is reset when the condition is disabled.
    /// </summary>
    OnDisable
}
