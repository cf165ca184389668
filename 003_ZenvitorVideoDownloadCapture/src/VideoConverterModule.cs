using log4net;
using Zenvitor.Utils.VideoConverter.UserControlConvert;

namespace Zenvitor.VideoDownloadCapture
{
    /// <summary>
    /// The product's side of the converter module: sets the module up at start and tells it the
    /// registration state, which decides its trial reminder and trial checks.
    /// </summary>
    public static class VideoConverterModule
    {
        private static readonly ILog log = LogManager.GetLogger(typeof(VideoConverterModule));

        public static void Initialize()
        {
            if (Zenvitor.Utils.VideoConverter.Initialization.Initialize() < 0)
            {
                log.Error("The converter module could not set up FFmpeg.");
            }
        }

        public static void UpdateTrailReminder()
        {
            UserControlConvert.Registered = RegisterMgr.IsRegistered;
        }
    }
}
