namespace NormeTra.UaServer;

/// <summary>
/// Defines constants for well-known condition state names.
/// </summary>
public static class ConditionStateNames
{
    /// <summary>
    /// The 'Disabled' state.
    /// </summary>
    public const string Disabled = "Disabled";

    /// <summary>
    /// The 'Enabled' state.
    /// </summary>
    public const string Enabled = "Enabled";

    /// <summary>
    /// The 'Inactive' state.
    /// </summary>
    public const string Inactive = "Inactive";

    /// <summary>
    /// The 'Active' state.
    /// </summary>
    public const string Active = "Active";

    /// <summary>
    /// The 'Unacknowledged' state.
    /// </summary>
    public const string Unacknowledged = "Unacknowledged";

    /// <summary>
    /// The 'Acknowledged' state.
    /// </summary>
    public const string Acknowledged = "Acknowledged";

    /// <summary>
    /// The 'Unconfirmed' state.
    /// </summary>
    public const string Unconfirmed = "Unconfirmed";

    /// <summary>
    /// The 'Confirmed' state.
    /// </summary>
    public const string Confirmed = "Confirmed";

    /// <summary>
    /// The 'Unsuppressed' state.
    /// </summary>
    public const string Unsuppressed = "Unsuppressed";

    /// <summary>
    /// The 'Suppressed' state.
    /// </summary>
    public const string Suppressed = "Suppressed";

    /// <summary>
    /// The 'In Service' state.
    /// </summary>
    public const string InService = "In Service";

    /// <summary>
    /// The 'Out Of Service' state.
    /// </summary>
    public const string OutOfService = "Out Of Service";

    /// <summary>
    /// The 'Not Silenced' state.
    /// </summary>
    public const string NotSilenced = "Not Silenced";

    /// <summary>
    /// The 'Silenced' state.
    /// </summary>
    public const string Silenced = "Silenced";

    /// <summary>
    /// The 'Unlatched' state.
    /// </summary>
    public const string Unlatched = "Unlatched";

    /// <summary>
    /// The 'Latched' state.
    /// </summary>
    public const string Latched = "Latched";

    /// <summary>
    /// The 'HighHigh inactive' state.
    /// </summary>
    public const string HighHighInactive = "HighHigh inactive";

    /// <summary>
    /// The 'HighHigh active' state.
    /// </summary>
    public const string HighHighActive = "HighHigh active";

    /// <summary>
    /// The 'High inactive' state.
    /// </summary>
    public const string HighInactive = "High inactive";

    /// <summary>
    /// The 'High active' state.
    /// </summary>
    public const string HighActive = "High active";

    /// <summary>
    /// The 'Low inactive' state.
    /// </summary>
    public const string LowInactive = "Low inactive";

    /// <summary>
    /// The 'Low active' state.
    /// </summary>
    public const string LowActive = "Low active";

    /// <summary>
    /// The 'LowLow inactive' state.
    /// </summary>
    public const string LowLowInactive = "LowLow inactive";

    /// <summary>
    /// The 'LowLow active' state.
    /// </summary>
    public const string LowLowActive = "LowLow active";
}
