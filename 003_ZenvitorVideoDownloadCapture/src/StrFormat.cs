/*
 * Builds two shared StringFormat objects once, in the static constructor, for drawing single-line
 * text that neither wraps nor is clipped.
 */
using System.Drawing;

namespace Zenvitor.VideoDownloadCapture
{
    public static class StrFormat
    {
        private static StringFormat _bothCentered;
        private static StringFormat _vCentered;

        public static StringFormat BothCentered => _bothCentered;

        public static StringFormat VCentered
        {
            get
            {
                return _vCentered;
            }
        }          
        /// <summary>
        /// BothCentered centres text both ways, while VCentered only centres it vertically and
        /// leaves horizontal alignment at its default. Every caller gets the same instances, so
        /// changing a property on one affects all later drawing that uses it.
        /// </summary>
        static StrFormat()
        {
            _bothCentered = new StringFormat(StringFormatFlags.NoWrap | StringFormatFlags.NoClip);
            _vCentered = new StringFormat(StringFormatFlags.NoWrap | StringFormatFlags.NoClip);
            _bothCentered.Alignment = StringAlignment.Center;
            _bothCentered.LineAlignment = StringAlignment.Center;
            _vCentered.LineAlignment = StringAlignment.Center;
        }
    }
}
