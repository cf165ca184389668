using System;
using System.Drawing;
using System.Windows.Forms;

namespace Zenvitor.VideoDownloadCapture.Controls
{
    /// <summary>
    /// Menu item with its own normal and hover colours and images.
    /// </summary>
    public class ToolStripMenuItemEx : ToolStripMenuItem
    {
        private Image normalImage, hoverImage;

        public Color NormalBackColor { get; set; } = Color.White;
        public Color NormalForeColor { get; set; } = Color.FromArgb(102, 102, 102);
        public Color HoverBackColor { get; set; } = Color.FromArgb(243, 247, 250);
        public Color HoverForeColor { get; set; } = Color.FromArgb(99, 168, 235);

        public Image NormalImage { get { return normalImage; } set { normalImage = value; Image = Selected ? hoverImage : value; } }
        public Image HoverImage { get { return hoverImage; } set { hoverImage = value; } }

        public void SetImages(Image normal, Image hover)
        {
            hoverImage = hover;
            NormalImage = normal;
        }

        protected override void OnMouseEnter(EventArgs e)
        {
            base.OnMouseEnter(e);
            if (hoverImage != null) Image = hoverImage;
        }

        protected override void OnMouseLeave(EventArgs e)
        {
            base.OnMouseLeave(e);
            Image = normalImage;
        }
    }
}
