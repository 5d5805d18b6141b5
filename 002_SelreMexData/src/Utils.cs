/*
 * Combines the hash codes of several keys into one order-sensitive value, so (a, b) and (b, a)
 * usually differ. A null key contributes 0, and no keys at all returns the seed.
 */
namespace SelreMex.Data
{
    static class Utils
    {
        public static int GetHashCode(params object[] keys)
        {
            // Unchecked lets the multiplication wrap on overflow. It also lets the seed constant,
            // which exceeds int.MaxValue, be cast to int.
            unchecked
            {
                int hash = (int)2166136261;
                foreach (var el in keys)
                {
                    hash = (hash * 16777619) ^ (el != null ? el.GetHashCode() : 0);
                }
                return hash;
            }
        }
    }
}
