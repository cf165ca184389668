using System.Drawing;
using System.Windows.Forms;

namespace Zenvitor.VideoDownloadCapture.Controls
{
    /// <summary>
    /// The Convert page's status strip: the converter's last status line.
    /// </summary>
    public class ConvertStatusBar : UserControl
    {
        private readonly Label lblStatus = new Label { Name = "lblStatus", Dock = DockStyle.Fill, TextAlign = ContentAlignment.MiddleLeft, Padding = new Padding(12, 0, 0, 0), ForeColor = Color.FromArgb(102, 102, 102) };

        public ConvertStatusBar()
        {
            Controls.Add(lblStatus);
        }

        public void SetStatus(string text)
        {
            lblStatus.Text = text;
        }

        /// <summary>
        /// Empties the strip (the main window is closing).
        /// </summary>
        public void Clear()
        {
            lblStatus.Text = "";
        }
    }
}
