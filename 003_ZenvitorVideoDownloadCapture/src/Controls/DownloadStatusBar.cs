using System.Windows.Forms;

namespace Zenvitor.VideoDownloadCapture.Controls
{
    public class DownloadStatusBar : UserControl
    {
        public void Clear() { }
    }
}
