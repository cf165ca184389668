namespace Zenvitor.VideoDownloadCapture.Download
{
    /// <summary>
    /// Network video detection (shell; the detect issue joins the interception proxy).
    /// </summary>
    public static class DownloadDetecter
    {
        public static bool Detecting { get; private set; }

        public static void StartDetect(bool showTip)
        {
            Detecting = true;
        }

        public static void StopDetect()
        {
            Detecting = false;
        }
    }
}
