using System.IO;

namespace Zenvitor.VideoDownloadCapture.Download
{
    /// <summary>
    /// Download subsystem start-up (the download issue adds the rest).
    /// </summary>
    public static class DownloadEnv
    {
        public static void Initialize()
        {
            Directory.CreateDirectory(AppSettings.DownloadOutputDir);
        }
    }
}
