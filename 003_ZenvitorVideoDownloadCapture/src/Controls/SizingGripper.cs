using System.Drawing;
using System.Windows.Forms;

namespace Zenvitor.VideoDownloadCapture.Controls
{
    /// <summary>
    /// Bottom-right grip that resizes the borderless form it sits on by dragging.
    /// </summary>
    public class SizingGripper : Control
    {
        private Point downAt;
        private Size downSize;

        public SizingGripper()
        {
            SetStyle(ControlStyles.SupportsTransparentBackColor | ControlStyles.UserPaint, true);
        }

        protected override void OnMouseDown(MouseEventArgs e)
        {
            base.OnMouseDown(e);
            var form = FindForm();
            if (e.Button != MouseButtons.Left || form == null || form.WindowState != FormWindowState.Normal)
                return;
            downAt = Cursor.Position;
            downSize = form.Size;
            Capture = true;
        }

        protected override void OnMouseMove(MouseEventArgs e)
        {
            base.OnMouseMove(e);
            var form = FindForm();
            if (!Capture || form == null)
                return;
            var now = Cursor.Position;
            form.Size = new Size(downSize.Width + now.X - downAt.X, downSize.Height + now.Y - downAt.Y);
        }

        protected override void OnMouseUp(MouseEventArgs e)
        {
            base.OnMouseUp(e);
            Capture = false;
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            using (var brush = new SolidBrush(Color.FromArgb(180, 190, 196)))
                for (int i = 0; i < 3; i++)
                    e.Graphics.FillRectangle(brush, Width - 2 - i * 3, Height - 2, 2, 2);
        }
    }
}
