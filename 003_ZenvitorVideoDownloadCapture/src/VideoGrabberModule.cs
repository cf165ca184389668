namespace Zenvitor.VideoDownloadCapture
{
    /// <summary>
    /// The product's side of the grabber (embedded browser) module (plain for now; the detect
    /// issue fills it).
    /// </summary>
    public static class VideoGrabberModule
    {
        public static void Initialize()
        {
        }

        public static void ShowBrowserDevTools()
        {
        }
    }
}
