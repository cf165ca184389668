namespace Zenvitor.Media.FFMpeg
{
    /// <summary>
    /// Settings of an output file; bit rates in bit/s, Duration in microseconds.
    /// </summary>
    public class OutputMediaFileInfo
    {
        public long Duration;
        public double Framerate;
        public int Width;
        public int Height;
        public int Audio_bitrate;
        public int Video_bitrate;

        public int Recommended_AudioBitrate
        {
            get { return 128000; }
        }

        /// <summary>
        /// About 0.1 bit per pixel and frame, e.g. 1280x720 at 25 fps gives 2304000.
        /// </summary>
        public int Recommended_VideoBitrate
        {
            get { return (int)(Width * Height * Framerate * 0.1); }
        }
    }
}
