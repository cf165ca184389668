namespace Zenvitor.Media.FFMpeg
{
    /// <summary>
    /// A part of a video turned into an animated GIF. Times in microseconds; Width, Height and
    /// Framerate 0 keep the video's.
    /// </summary>
    public class InfoVideoToGIF
    {
        public string Video_path;
        public string Gif_path;
        public long Start_time;
        public long Duration;
        public int Width;
        public int Height;
        public double Framerate = 10;

        /// <summary>
        /// Probes the video and sets task up for the GIF run; below zero on failure.
        /// </summary>
        public int SetGifParams(ConvertTask task)
        {
            task.in_file = Video_path;
            task.out_file = Gif_path;
            int ret = CommonClass.CheckInputMedia(task);
            if (ret < 0 || task.video_stream < 0)
                return -1;
            task.convert_type = ConvertType.VideotoGIF;
            task.out_vcname = "gif";
            task.audio_stream = -1;
            task.subtitle_stream = -1;
            if (Start_time > 0 || Duration > 0)
                task.clip_time_list = new System.Collections.Generic.List<ClipTime>() { new ClipTime() { start_time = Start_time, clip_duration = Duration } };
            task.out_reso_w = Width;
            task.out_reso_h = Height;
            task.out_framerate = Framerate;
            return 0;
        }
    }
}
