// Stand-in for the maker's Zenvitor.CommUtilities.Fonts: the shared UI fonts, named by their
// pixel size at 96 DPI and scaled for the screen.
using System.Drawing;

namespace Zenvitor.CommUtilities
{
    public static class Fonts
    {
        public static readonly Font Font12 = Create(12, FontStyle.Regular);
        public static readonly Font Font14 = Create(14, FontStyle.Regular);
        public static readonly Font Font14Bold = Create(14, FontStyle.Bold);
        public static readonly Font Font15Bold = Create(15, FontStyle.Bold);

        private static Font Create(int pixels, FontStyle style)
        {
            return new Font(FontFamily.GenericSansSerif, DpiHelper.GetScaledValue(pixels, ScaleXY.Y), style, GraphicsUnit.Pixel);
        }
    }
}
