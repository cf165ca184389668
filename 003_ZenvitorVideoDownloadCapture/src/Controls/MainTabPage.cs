using System.Drawing;
using System.Windows.Forms;

namespace Zenvitor.VideoDownloadCapture.Controls
{
    /// <summary>
    /// Base of the main window's pages; the main form forwards its lifecycle to them.
    /// </summary>
    public class MainTabPage : UserControl
    {
        public MainTabPage()
        {
            BackColor = Color.White;
        }

        /// <summary>
        /// The status bar shown with this page.
        /// </summary>
        public Control Statusbar { get; set; }

        public virtual void OnFormLoad() { }
        public virtual void OnFormShown() { }
        public virtual void OnFormClosing() { }
        public virtual void OnFormClosed() { }
    }
}
