/*
 * Holds fixed unsigned 32-bit codes, one per message kind, so other code can refer to a message
 * type by name instead of its number.
 */
namespace NormeTra.UaBase
{
    /// <summary>
    /// Static with only const members, so it cannot be instantiated and each value is fixed at
    /// compile time.
    /// </summary>
    public static class MessageTypes
    {
        public const uint Hello = 1179403592u;
        public const uint Acknowledge = 1179337537u;
        public const uint Error = 1179800133u;
        public const uint Open = 1179537487u;
        public const uint Close = 1179601987u;
        public const uint MessageFinal = 1179079501u;
        public const uint MessageIntermediate = 1128747853u;
        public const uint MessageAbort = 1095193421u;
        public const uint ReverseHello = 1178945618u;
    }
}
