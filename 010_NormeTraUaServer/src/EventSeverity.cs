namespace NormeTra.UaServer;

/// <summary>
/// Defines well-known event severity levels.
/// </summary>
public enum EventSeverity
{
    /// <summary>
    /// The maximum severity.
    /// </summary>
    Max = 1000,

    /// <summary>
    /// A high severity.
    /// </summary>
    High = 900,

    /// <summary>
    /// A medium high severity.
    /// </summary>
    MediumHigh = 700,

    /// <summary>
    /// A medium severity.
    /// </summary>
    Medium = 500,

    /// <summary>
    /// A medium low severity.
    /// </summary>
    MediumLow = 300,

    /// <summary>
    /// A low severity.
    /// </summary>
    Low = 100,

    /// <summary>
    /// The minimum severity.
    /// </summary>
    Min = 1
}
