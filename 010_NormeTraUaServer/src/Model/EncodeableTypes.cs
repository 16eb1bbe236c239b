namespace NormeTra.UaServer.Model;

/// <summary>
/// Defines the encodeable typed supported by the UA server library.
/// </summary>
public class EncodeableTypes
{
    /// <summary>
    /// Registers the encodeable types defined in this module.
    /// </summary>
    /// <param name="context">The context to use.</param>
    public static void RegisterEncodeableTypes(NormeTra.UaBase.MessageContext context)
    {
    }
}
