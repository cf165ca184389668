using System.Drawing;
using System.Windows.Forms;

namespace Zenvitor.VideoDownloadCapture
{
    /// <summary>
    /// Dim overlay laid over the main window while a modal window is open over it.
    /// </summary>
    public class DisableMaskForm : Form
    {
        public DisableMaskForm()
        {
            FormBorderStyle = FormBorderStyle.None;
            ShowInTaskbar = false;
            StartPosition = FormStartPosition.Manual;
            BackColor = Color.Black;
            Opacity = 0.3;
        }

        protected override bool ShowWithoutActivation { get { return true; } }
    }
}
