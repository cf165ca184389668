using System.Drawing;
using System.Windows.Forms;

namespace Zenvitor.VideoDownloadCapture.Controls
{
    /// <summary>
    /// Flat menu renderer that paints ToolStripMenuItemEx items in their normal or hover colours.
    /// </summary>
    public class ContentMenuRender : ToolStripProfessionalRenderer
    {
        protected override void OnRenderToolStripBorder(ToolStripRenderEventArgs e)
        {
            using (var pen = new Pen(Color.FromArgb(229, 234, 237)))
                e.Graphics.DrawRectangle(pen, 0, 0, e.AffectedBounds.Width - 1, e.AffectedBounds.Height - 1);
        }

        protected override void OnRenderImageMargin(ToolStripRenderEventArgs e)
        {
        }

        protected override void OnRenderMenuItemBackground(ToolStripItemRenderEventArgs e)
        {
            var item = e.Item as ToolStripMenuItemEx;
            if (item == null)
            {
                base.OnRenderMenuItemBackground(e);
                return;
            }
            using (var brush = new SolidBrush(item.Selected && item.Enabled ? item.HoverBackColor : item.NormalBackColor))
                e.Graphics.FillRectangle(brush, new Rectangle(Point.Empty, item.Size));
        }

        protected override void OnRenderItemText(ToolStripItemTextRenderEventArgs e)
        {
            var item = e.Item as ToolStripMenuItemEx;
            if (item != null && item.Enabled)
                e.TextColor = item.Selected ? item.HoverForeColor : item.NormalForeColor;
            base.OnRenderItemText(e);
        }
    }
}
