using System.Windows.Forms;

namespace Zenvitor.VideoDownloadCapture.Controls
{
    public class ConvertStatusBar : UserControl
    {
        public void Clear() { }
    }
}
