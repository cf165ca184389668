using System.Drawing;
using System.Windows.Forms;
using Zenvitor.CommUtilities;

namespace Zenvitor.VideoDownloadCapture.Controls
{
    /// <summary>
    /// Status bar of the Download, Detect and Library pages: tasks downloading, done and failed,
    /// and the total speed.
    /// </summary>
    public class DownloadStatusBar : UserControl
    {
        private readonly Label label = new Label { Name = "lblCounts", Dock = DockStyle.Fill, TextAlign = ContentAlignment.MiddleLeft, AutoEllipsis = true };

        public DownloadStatusBar()
        {
            Controls.Add(label);
        }

        public void UpdateCounts(int downloading, int done, int failed, long bytesPerSecond)
        {
            var text = string.Format(Lang.Get("dl_statusbar"), downloading, done, failed, DownloadTabPage.FormatBytes(bytesPerSecond));
            if (label.Text != text)
                label.Text = text;
        }

        public void Clear()
        {
            label.Text = "";
        }
    }
}
