using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Windows.Forms;

namespace Zenvitor.VideoDownloadCapture.Controls
{
    /// <summary>
    /// Rounded text button; RegionClick is raised for clicks inside the rounded shape.
    /// </summary>
    public class RoundButton2 : Control
    {
        public enum ButtonColorStyle
        {
            SolidBlue,
        }

        private string textStr = "";
        private bool hovering;

        public event EventHandler RegionClick;

        public RoundButton2()
        {
            SetStyle(ControlStyles.SupportsTransparentBackColor | ControlStyles.OptimizedDoubleBuffer | ControlStyles.AllPaintingInWmPaint | ControlStyles.UserPaint | ControlStyles.ResizeRedraw, true);
            Cursor = Cursors.Hand;
        }

        public bool AutoWidth { get; set; }
        public ButtonColorStyle ColorStyle { get; set; }
        public int HPadding { get; set; }

        public string TextStr
        {
            get { return textStr; }
            set
            {
                textStr = value ?? "";
                if (AutoWidth) UpdateWidth();
                Invalidate();
            }
        }

        /// <summary>
        /// Fits the width to the text plus HPadding on each side.
        /// </summary>
        public void UpdateWidth()
        {
            Width = TextRenderer.MeasureText(textStr, Font).Width + HPadding * 2;
        }

        private GraphicsPath Shape()
        {
            var path = new GraphicsPath();
            int d = Math.Max(2, Height - 1);
            path.AddArc(0, 0, d, d, 90, 180);
            path.AddArc(Width - 1 - d, 0, d, d, 270, 180);
            path.CloseFigure();
            return path;
        }

        protected override void OnMouseEnter(EventArgs e) { base.OnMouseEnter(e); hovering = true; Invalidate(); }
        protected override void OnMouseLeave(EventArgs e) { base.OnMouseLeave(e); hovering = false; Invalidate(); }

        protected override void OnMouseClick(MouseEventArgs e)
        {
            base.OnMouseClick(e);
            using (var path = Shape())
                if (path.IsVisible(e.Location) && RegionClick != null)
                    RegionClick(this, EventArgs.Empty);
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            e.Graphics.SmoothingMode = SmoothingMode.AntiAlias;
            using (var path = Shape())
            using (var brush = new SolidBrush(hovering ? Color.FromArgb(80, 160, 240) : Color.FromArgb(42, 130, 228)))
                e.Graphics.FillPath(brush, path);
            TextRenderer.DrawText(e.Graphics, textStr, Font, ClientRectangle, Color.White,
                TextFormatFlags.HorizontalCenter | TextFormatFlags.VerticalCenter);
        }
    }
}
