// Stand-in for the maker's Zenvitor.CommUtilities.FrameForm: a borderless window with its own
// header. Subclasses paint the header (fill, icon, title, buttons) through the members below;
// this class hit-tests the close, maximise and minimise buttons through the virtual
// Get*ButtonRect methods, keeps their hover/pressed flags, acts on a click, and drags the window
// by the mouse inside WindowMovingRegion. Plain managed code, so it works under Mono.
using System;
using System.Drawing;
using System.Windows.Forms;

namespace Zenvitor.CommUtilities
{
    public class FrameForm : Form
    {
        private enum CaptionButton
        {
            None,
            Close,
            Max,
            Min
        }

        private static readonly Brush defaultHeaderBrush = new SolidBrush(Color.FromArgb(45, 45, 48));
        private static readonly Brush defaultTitleBrush = new SolidBrush(Color.White);

        private readonly StringFormat titleTextFormat = new StringFormat { LineAlignment = StringAlignment.Center, Trimming = StringTrimming.EllipsisCharacter };
        private CaptionButton hover = CaptionButton.None;
        private CaptionButton pressed = CaptionButton.None;
        private bool dragging;
        private Point dragStartCursor;
        private Point dragStartLocation;
        private Icon iconOfImage;
        private Image iconImage;
        private bool composited;

        public FrameForm()
        {
            FormBorderStyle = FormBorderStyle.None;
            DoubleBuffered = true;
            SetStyle(ControlStyles.ResizeRedraw, true);
        }

        #region header painting hooks

        protected virtual Brush WinHeaderBrush
        {
            get { return defaultHeaderBrush; }
        }

        protected virtual Brush WinTitleBrush
        {
            get { return defaultTitleBrush; }
        }

        protected virtual Font TitleFont
        {
            get { return Fonts.Font14Bold; }
        }

        /// <summary>
        /// Where a left mouse-down starts dragging the window (client coordinates). Null means the
        /// whole header.
        /// </summary>
        protected virtual Region WindowMovingRegion
        {
            get { return null; }
        }

        /// <summary>
        /// Height of the header, 95 pixels at 96 DPI.
        /// </summary>
        protected int HEADER_HEIGHT
        {
            get { return DpiHelper.GetScaledValue(95, ScaleXY.Y); }
        }

        /// <summary>
        /// The window icon as an image, for the header (a blank image when there is no icon).
        /// </summary>
        protected Image DefaultIconImg
        {
            get
            {
                if (iconImage == null || !ReferenceEquals(iconOfImage, Icon))
                {
                    iconOfImage = Icon;
                    Image img = null;
                    try
                    {
                        if (Icon != null) img = Icon.ToBitmap();
                    }
                    catch
                    {
                    }
                    if (iconImage != null) iconImage.Dispose();
                    iconImage = img ?? new Bitmap(32, 32);
                }
                return iconImage;
            }
        }

        protected StringFormat TitleTextFormat
        {
            get { return titleTextFormat; }
        }

        protected virtual Rectangle GetIconRect()
        {
            return new Rectangle(DpiHelper.GetScaledPoint(14, 20), DpiHelper.GetScaledSize(32, 32));
        }

        protected virtual Rectangle GetTitleRect()
        {
            return new Rectangle(DpiHelper.GetScaledPoint(52, 20), DpiHelper.GetScaledSize(248, 32));
        }

        protected virtual Rectangle GetCloseButtonRect()
        {
            var size = DpiHelper.GetScaledSize(18, 18);
            return new Rectangle(Width - DpiHelper.GetScaledValue(11, ScaleXY.X) - size.Width, DpiHelper.GetScaledValue(14, ScaleXY.Y), size.Width, size.Height);
        }

        protected virtual Rectangle GetMaxButtonRect()
        {
            if (!MaximizeBox) return Rectangle.Empty;
            var rect = GetCloseButtonRect();
            rect.X -= rect.Width + DpiHelper.GetScaledValue(9, ScaleXY.X);
            return rect;
        }

        protected virtual Rectangle GetMinButtonRect()
        {
            if (!MinimizeBox) return Rectangle.Empty;
            var rect = MaximizeBox ? GetMaxButtonRect() : GetCloseButtonRect();
            rect.X -= rect.Width + DpiHelper.GetScaledValue(9, ScaleXY.X);
            return rect;
        }

        /// <summary>
        /// Paints the caption buttons: plain glyphs here; subclasses draw their own images.
        /// </summary>
        protected virtual void DrawButtons(Graphics graphics)
        {
            using (var pen = new Pen(Color.White, 2))
            {
                var r = GetCloseButtonRect();
                graphics.DrawLine(pen, r.Left + 3, r.Top + 3, r.Right - 3, r.Bottom - 3);
                graphics.DrawLine(pen, r.Right - 3, r.Top + 3, r.Left + 3, r.Bottom - 3);
                r = GetMaxButtonRect();
                if (!r.IsEmpty) graphics.DrawRectangle(pen, r.Left + 3, r.Top + 3, r.Width - 6, r.Height - 6);
                r = GetMinButtonRect();
                if (!r.IsEmpty) graphics.DrawLine(pen, r.Left + 3, r.Bottom - 4, r.Right - 3, r.Bottom - 4);
            }
        }

        #endregion

        #region caption button state

        protected bool MouseHoverBtnClose
        {
            get { return hover == CaptionButton.Close; }
        }

        protected bool MouseHoverBtnMax
        {
            get { return hover == CaptionButton.Max; }
        }

        protected bool MouseHoverBtnMin
        {
            get { return hover == CaptionButton.Min; }
        }

        protected bool MouseDownBtnClose
        {
            get { return pressed == CaptionButton.Close; }
        }

        protected bool MouseDownBtnMax
        {
            get { return pressed == CaptionButton.Max; }
        }

        protected bool MouseDownBtnMin
        {
            get { return pressed == CaptionButton.Min; }
        }

        private Rectangle GetButtonRect(CaptionButton button)
        {
            switch (button)
            {
                case CaptionButton.Close: return GetCloseButtonRect();
                case CaptionButton.Max: return GetMaxButtonRect();
                case CaptionButton.Min: return GetMinButtonRect();
                default: return Rectangle.Empty;
            }
        }

        private CaptionButton HitTest(Point p)
        {
            if (GetCloseButtonRect().Contains(p)) return CaptionButton.Close;
            if (GetMaxButtonRect().Contains(p)) return CaptionButton.Max;
            if (GetMinButtonRect().Contains(p)) return CaptionButton.Min;
            return CaptionButton.None;
        }

        private void SetHover(CaptionButton value)
        {
            if (hover == value) return;
            Invalidate(GetButtonRect(hover));
            hover = value;
            Invalidate(GetButtonRect(hover));
        }

        private void SetPressed(CaptionButton value)
        {
            if (pressed == value) return;
            Invalidate(GetButtonRect(pressed));
            pressed = value;
            Invalidate(GetButtonRect(pressed));
        }

        private bool InMovingRegion(Point p)
        {
            var region = WindowMovingRegion;
            if (region != null)
            {
                try
                {
                    return region.IsVisible(p);
                }
                catch (ObjectDisposedException)
                {
                }
            }
            return p.Y >= 0 && p.Y < HEADER_HEIGHT;
        }

        #endregion

        #region mouse

        protected override void OnMouseMove(MouseEventArgs e)
        {
            if (dragging)
            {
                if ((MouseButtons & MouseButtons.Left) == 0)
                {
                    dragging = false;
                }
                else
                {
                    var cursor = Cursor.Position;
                    Location = new Point(dragStartLocation.X + cursor.X - dragStartCursor.X, dragStartLocation.Y + cursor.Y - dragStartCursor.Y);
                }
            }
            SetHover(dragging ? CaptionButton.None : HitTest(e.Location));
            base.OnMouseMove(e);
        }

        protected override void OnMouseDown(MouseEventArgs e)
        {
            if (e.Button == MouseButtons.Left)
            {
                var button = HitTest(e.Location);
                SetPressed(button);
                if (button == CaptionButton.None && WindowState == FormWindowState.Normal && InMovingRegion(e.Location))
                {
                    dragging = true;
                    dragStartCursor = Cursor.Position;
                    dragStartLocation = Location;
                }
            }
            base.OnMouseDown(e);
        }

        protected override void OnMouseUp(MouseEventArgs e)
        {
            var button = pressed;
            dragging = false;
            SetPressed(CaptionButton.None);
            base.OnMouseUp(e);
            // The button acts when the mouse is released over the button it was pressed on; the
            // action runs after this mouse event has finished.
            if (e.Button == MouseButtons.Left && button != CaptionButton.None && HitTest(e.Location) == button && IsHandleCreated)
            {
                BeginInvoke((MethodInvoker)(() => DoCaptionAction(button)));
            }
        }

        protected override void OnMouseLeave(EventArgs e)
        {
            SetHover(CaptionButton.None);
            base.OnMouseLeave(e);
        }

        protected override void OnMouseDoubleClick(MouseEventArgs e)
        {
            base.OnMouseDoubleClick(e);
            if (e.Button == MouseButtons.Left && MaximizeBox && HitTest(e.Location) == CaptionButton.None && InMovingRegion(e.Location))
            {
                ToggleMaximized();
            }
        }

        private void DoCaptionAction(CaptionButton button)
        {
            switch (button)
            {
                case CaptionButton.Close:
                    DoClose();
                    break;
                case CaptionButton.Max:
                    ToggleMaximized();
                    break;
                case CaptionButton.Min:
                    WindowState = FormWindowState.Minimized;
                    break;
            }
        }

        private void ToggleMaximized()
        {
            if (WindowState == FormWindowState.Maximized)
            {
                WindowState = FormWindowState.Normal;
            }
            else
            {
                MaximizedBounds = Screen.FromControl(this).WorkingArea;
                WindowState = FormWindowState.Maximized;
            }
            UpdateRegion();
        }

        #endregion

        /// <summary>
        /// The maker's library sets WS_EX_COMPOSITED here to stop flicker; double buffering does
        /// that job in this stand-in, so only the flag is kept.
        /// </summary>
        protected void SetComposited(bool value)
        {
            composited = value;
        }

        /// <summary>
        /// Closes the window the normal way (through OnClosing).
        /// </summary>
        protected void DoClose()
        {
            Close();
        }

        /// <summary>
        /// Recomputes the window's shape after a show, restore or maximise. The window is a plain
        /// rectangle here, so the shape is cleared and the frame repainted.
        /// </summary>
        public void UpdateRegion()
        {
            if (Region != null) Region = null;
            Invalidate();
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                titleTextFormat.Dispose();
                if (iconImage != null) iconImage.Dispose();
            }
            base.Dispose(disposing);
        }
    }
}
