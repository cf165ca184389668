namespace Zenvitor.Media.FFMpeg
{
    /// <summary>
    /// The exit hook of FFmpeg's command line tools. The tools run here as the separate ffmpeg
    /// program (see VideoConvert), so there is no in-process exit to hook.
    /// </summary>
    public static class CMDUtils
    {
        public delegate void ExitCallback(int ret);

        public static void register_exit(ExitCallback cb)
        {
        }
    }
}
