/*
 * Paints a header tile by hand: one of three images centred near the top, the title in a band near
 * the bottom, and a white bar along the bottom edge while selected. A left click or a direct set
 * of IsSelected selects it. BeSelected fires only on a change from unselected to selected, and
 * only while SuspendBeSelected is false, so a caller can select a tile in code without the event.
 * Nothing here unselects other tiles.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using Zenvitor.CommUtilities;

namespace Zenvitor.VideoDownloadCapture.Controls
{
    /// <summary>
    /// A tab tile in the header: an image over its title. A click selects it; becoming selected
    /// raises BeSelected unless SuspendBeSelected is set.
    /// </summary>
    public class MainTabTile : Control
    {
        private Image imageNormal, imageHover, imageSelected;
        private bool isSelected, hovering;
        private string title = "";

        public event EventHandler BeSelected;

        public MainTabTile()
        {
            // User painting with double buffering keeps all drawing in OnPaint without flicker,
            // and ResizeRedraw repaints the tile when its size changes.
            SetStyle(ControlStyles.SupportsTransparentBackColor | ControlStyles.OptimizedDoubleBuffer | ControlStyles.AllPaintingInWmPaint | ControlStyles.UserPaint | ControlStyles.ResizeRedraw, true);
            Cursor = Cursors.Hand;
        }

        public Image ImageNormal { get { return imageNormal; } set { imageNormal = value; Invalidate(); } }
        public Image ImageHover { get { return imageHover; } set { imageHover = value; Invalidate(); } }
        public Image ImageSelected { get { return imageSelected; } set { imageSelected = value; Invalidate(); } }
        public bool SuspendBeSelected { get; set; }
        public string Title { get { return title; } set { title = value ?? ""; Invalidate(); } }

        public bool IsSelected
        {
            get { return isSelected; }
            set
            {
                // Setting the current value returns early, so clicking an already selected tile
                // neither repaints nor raises the event again.
                if (isSelected == value)
                    return;
                isSelected = value;
                Invalidate();
                if (value && !SuspendBeSelected && BeSelected != null)
                    BeSelected(this, EventArgs.Empty);
            }
        }

        public void SetImages(Image normal, Image hover, Image selected)
        {
            imageNormal = normal;
            imageHover = hover;
            imageSelected = selected;
            Invalidate();
        }

        protected override void OnMouseEnter(EventArgs e) { base.OnMouseEnter(e); hovering = true; Invalidate(); }
        protected override void OnMouseLeave(EventArgs e) { base.OnMouseLeave(e); hovering = false; Invalidate(); }

        protected override void OnMouseClick(MouseEventArgs e)
        {
            base.OnMouseClick(e);
            if (e.Button == MouseButtons.Left)
                IsSelected = true;
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            // Selection wins over hover, and hover over normal: a selected tile under the mouse
            // still shows its selected image.
            var img = isSelected ? imageSelected : (hovering ? imageHover : imageNormal);
            int top = DpiHelper.GetScaledValue(14, ScaleXY.Y);
            if (img != null)
                e.Graphics.DrawImage(img, (Width - img.Width) / 2, top, img.Width, img.Height);
            // The title band starts 30 scaled units above the bottom and is 24 high, leaving the
            // lowest 6 units free for the 4-unit selection bar.
            var textRect = new Rectangle(0, Height - DpiHelper.GetScaledValue(30, ScaleXY.Y), Width, DpiHelper.GetScaledValue(24, ScaleXY.Y));
            TextRenderer.DrawText(e.Graphics, title, Fonts.Font12, textRect, Color.White,
                TextFormatFlags.HorizontalCenter | TextFormatFlags.VerticalCenter | TextFormatFlags.EndEllipsis);
            if (isSelected)
                using (var b = new SolidBrush(Color.White))
                    e.Graphics.FillRectangle(b, 0, Height - DpiHelper.GetScaledValue(4, ScaleXY.Y), Width, DpiHelper.GetScaledValue(4, ScaleXY.Y));
        }
    }
}
