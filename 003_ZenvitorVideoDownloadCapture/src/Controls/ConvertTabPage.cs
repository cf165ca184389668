using System.Windows.Forms;
using Zenvitor.Utils.VideoGrabber;

namespace Zenvitor.VideoDownloadCapture.Controls
{
    public class ConvertTabPage : MainTabPage
    {
        public void AddFiles(string[] filePaths)
        {
        }
    }
}
