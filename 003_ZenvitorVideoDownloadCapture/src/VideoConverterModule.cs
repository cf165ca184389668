namespace Zenvitor.VideoDownloadCapture
{
    /// <summary>
    /// The product's side of the converter module (plain for now; the converter issue fills it).
    /// </summary>
    public static class VideoConverterModule
    {
        public static void Initialize()
        {
        }

        public static void UpdateTrailReminder()
        {
        }
    }
}
