// Stand-in for the maker's Zenvitor.CommUtilities DPI helper (DpiHelper, ScaleXY).
// Scales 96-DPI design values by the screen's DPI, read once in the static constructor so it
// already works while forms are built, before SetDpiAware is called.
using System;
using System.Drawing;
using System.Windows.Forms;

namespace Zenvitor.CommUtilities
{
    public enum ScaleXY
    {
        X,
        Y
    }

    public static class DpiHelper
    {
        private static readonly float scaleX = 1f;
        private static readonly float scaleY = 1f;

        static DpiHelper()
        {
            try
            {
                using (var g = Graphics.FromHwnd(IntPtr.Zero))
                {
                    if (g.DpiX > 0) scaleX = g.DpiX / 96f;
                    if (g.DpiY > 0) scaleY = g.DpiY / 96f;
                }
            }
            catch
            {
                // No display: keep 96 DPI.
            }
        }

        /// <summary>
        /// The maker's library asks Windows for per-monitor DPI awareness here. Under Mono there is
        /// nothing to ask; the scale read at start stays in force.
        /// </summary>
        public static void SetDpiAware()
        {
        }

        public static int GetScaledValue(int value, ScaleXY axis)
        {
            return (int)Math.Round(value * (axis == ScaleXY.X ? scaleX : scaleY));
        }

        public static Size GetScaledSize(int width, int height)
        {
            return new Size(GetScaledValue(width, ScaleXY.X), GetScaledValue(height, ScaleXY.Y));
        }

        public static Point GetScaledPoint(int x, int y)
        {
            return new Point(GetScaledValue(x, ScaleXY.X), GetScaledValue(y, ScaleXY.Y));
        }

        public static Padding GetScaledPadding(int left, int top, int right, int bottom)
        {
            return new Padding(GetScaledValue(left, ScaleXY.X), GetScaledValue(top, ScaleXY.Y),
                GetScaledValue(right, ScaleXY.X), GetScaledValue(bottom, ScaleXY.Y));
        }
    }
}
