// Stand-in for the maker's Zenvitor.Infrastructure.Extension library: clamps for whole numbers and
// an approximate comparison of doubles (NumberExtension holds the double clamp).
using System;

namespace Zenvitor.Infrastructure.Extension
{
    public static class RangeExtension
    {
        public static int EnsureRange(this int value, int min, int max)
        {
            return Math.Min(Math.Max(value, min), max);
        }

        public static long EnsureRange(this long value, long min, long max)
        {
            return Math.Min(Math.Max(value, min), max);
        }

        /// <summary>True when the two differ by no more than 1e-5.</summary>
        public static bool ApproxEquals(this double d1, double d2)
        {
            return d1.CompareDouble(d2) == 0;
        }
    }
}
