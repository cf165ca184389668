/*
 * Draws a white dialog frame: a header strip of scaled height 34 that drags the window, the title
 * at its left, a gray X close button at its right that turns red on hover, and a one-pixel border.
 * Escape sets Cancel.
 */
using System.Drawing;
using System.Windows.Forms;
using Zenvitor.CommUtilities;

namespace Zenvitor.VideoDownloadCapture
{
    /// <summary>
    /// Frame of the program's pop-up dialogs: a borderless window with a thin white header that
    /// holds the title (TitleLeftSpacing from the left, when ShowTitle) and a close button, and is
    /// dragged by that header.
    /// </summary>
    public class PopupFrameForm : FrameForm
    {
        private static readonly Pen borderPen = new Pen(Color.FromArgb(200, 206, 214));
        private bool showTitle = true;

        public PopupFrameForm()
        {
            BackColor = Color.White;
            MinimizeBox = MaximizeBox = false;
            ShowInTaskbar = false;
            // KeyPreview lets OnKeyDown see Escape even when a child control has focus.
            KeyPreview = true;
        }

        public int TitleLeftSpacing { get; set; } = 20;

        public bool ShowTitle
        {
            get { return showTitle; }
            // Invalidate repaints, so the title shows or hides at once.
            set { showTitle = value; Invalidate(); }
        }

        private int PopupHeaderHeight
        {
            get { return DpiHelper.GetScaledValue(34, ScaleXY.Y); }
        }

        protected override Region WindowMovingRegion
        {
            get { return new Region(new Rectangle(0, 0, Width, PopupHeaderHeight)); }
        }

        protected override Rectangle GetTitleRect()
        {
            // Stops one header height short of the right edge to leave room for the close button;
            // with Width 400 and unscaled values the title spans x 20 to 366.
            return new Rectangle(TitleLeftSpacing, 0, Width - TitleLeftSpacing - PopupHeaderHeight, PopupHeaderHeight);
        }

        protected override Rectangle GetCloseButtonRect()
        {
            var size = DpiHelper.GetScaledSize(14, 14);
            // A 14x14 box, 12 from the right edge and centred in the header: with Width 400 and
            // unscaled values it sits at x 374, y 10.
            return new Rectangle(Width - DpiHelper.GetScaledValue(12, ScaleXY.X) - size.Width, (PopupHeaderHeight - size.Height) / 2, size.Width, size.Height);
        }

        protected override void DrawButtons(Graphics graphics)
        {
            using (var pen = new Pen(MouseHoverBtnClose ? Color.FromArgb(232, 17, 35) : Color.Gray, 2))
            {
                var r = GetCloseButtonRect();
                // Two diagonals inset 2 pixels form the X; the pen is made on each paint so it
                // picks up the hover colour.
                graphics.DrawLine(pen, r.Left + 2, r.Top + 2, r.Right - 2, r.Bottom - 2);
                graphics.DrawLine(pen, r.Right - 2, r.Top + 2, r.Left + 2, r.Bottom - 2);
            }
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            if (showTitle)
                TextRenderer.DrawText(e.Graphics, Text, Fonts.Font14, GetTitleRect(), Color.FromArgb(51, 51, 51),
                    TextFormatFlags.Left | TextFormatFlags.VerticalCenter | TextFormatFlags.EndEllipsis);
            DrawButtons(e.Graphics);
            // Width - 1 and Height - 1 because DrawRectangle covers one pixel more than its size;
            // it is drawn last so nothing paints over it.
            e.Graphics.DrawRectangle(borderPen, 0, 0, Width - 1, Height - 1);
        }

        protected override void OnKeyDown(KeyEventArgs e)
        {
            base.OnKeyDown(e);
            if (e.KeyCode == Keys.Escape)
                DialogResult = DialogResult.Cancel;
        }
    }
}
