using LANTAVIA.Libraries.Core;

namespace LANTAVIA.Libraries.ProcessModel
{
    /// <summary>
    /// The bit numbers of the process objects' states are given as long or uint
    /// (ValriVik.cs, CProcessEvent.cs); CBitmask numbers its bits by int.
    /// </summary>
    internal static class CBitmaskBits
    {
        public static bool IsSet(this CBitmask mask, long bit)
        {
            return mask.IsSet((int)bit);
        }

        public static void Set(this CBitmask mask, long bit)
        {
            mask.Set((int)bit);
        }

        public static void Reset(this CBitmask mask, long bit)
        {
            mask.Reset((int)bit);
        }
    }
}
