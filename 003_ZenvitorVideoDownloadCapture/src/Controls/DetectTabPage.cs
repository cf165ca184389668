using System.Windows.Forms;
using Zenvitor.Utils.VideoGrabber;

namespace Zenvitor.VideoDownloadCapture.Controls
{
    public class DetectTabPage : MainTabPage
    {
        public void OpenUrl(string url)
        {
        }
    }
}
