using System.Windows.Forms;
using Zenvitor.Utils.VideoGrabber;

namespace Zenvitor.VideoDownloadCapture.Controls
{
    /// <summary>
    /// The Detect page: the grabber's browser, into which OpenUrl loads an address.
    /// </summary>
    public class DetectTabPage : MainTabPage
    {
        private readonly DetectBrowser browser = new DetectBrowser { Dock = DockStyle.Fill };

        public DetectTabPage()
        {
            Controls.Add(browser);
        }

        public void OpenUrl(string url)
        {
            browser.Navigate(url);
        }
    }
}
