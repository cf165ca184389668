using System.Drawing;

namespace Zenvitor.VideoDownloadCapture.Properties
{
    /// <summary>
    /// Blank placeholder art, drawn in code: the product's own images are not part of the sources.
    /// </summary>
    internal static class Resources
    {
        public static Bitmap Placeholder(int width, int height, Color line, Color fill)
        {
            var bmp = new Bitmap(width, height);
            using (var g = Graphics.FromImage(bmp))
            {
                g.Clear(fill);
                using (var pen = new Pen(line))
                    g.DrawRectangle(pen, 0, 0, width - 1, height - 1);
            }
            return bmp;
        }

        public static Icon PlaceholderIcon(int size, Color fill)
        {
            using (var bmp = Placeholder(size, size, Color.White, fill))
                return Icon.FromHandle(bmp.GetHicon());
        }
    }
}
