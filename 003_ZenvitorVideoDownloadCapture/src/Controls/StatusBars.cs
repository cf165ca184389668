using System.Windows.Forms;

namespace Zenvitor.VideoDownloadCapture.Controls
{
    // The pages' status strips, plain for now: each page's issue fills in what its bar shows.

    public class DownloadStatusBar : UserControl
    {
        public void Clear() { }
    }

    public class ConvertStatusBar : UserControl
    {
        public void Clear() { }
    }
}
