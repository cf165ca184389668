// Stand-in for the maker's Zenvitor.Infrastructure.Extension library: number helpers (range clamp,
// double comparison with a tolerance, microseconds as a seconds string).
using System;
using System.Globalization;

namespace Zenvitor.Infrastructure.Extension
{
    public static class NumberExtension
    {
        public static double EnsureRange(this double value, double min, double max)
        {
            return Math.Min(Math.Max(value, min), max);
        }

        /// <summary>
        /// 1 when d1 > d2, -1 when d1 < d2, 0 when they differ by no more than 1e-5.
        /// </summary>
        public static int CompareDouble(this double d1, double d2)
        {
            double delta = d1 - d2;
            if (Math.Abs(delta) <= 1e-5)
                return 0;
            return delta < 0 ? -1 : 1;
        }

        /// <summary>
        /// Microseconds as seconds with three decimals, e.g. 6034000 gives "6.034".
        /// </summary>
        public static string ConvertToSeconds(this long microseconds)
        {
            return (microseconds / 1000 / 1000d).ToString("0.000", CultureInfo.InvariantCulture);
        }
    }
}
