using System;

namespace Zenvitor.Media.FFMpeg
{
    /// <summary>
    /// One stream of the input, as CheckInputMedia found it.
    /// </summary>
    [Serializable]
    public class StreamInfo
    {
        /// <summary>index of the stream in the file</summary>
        public int stream_index;
        /// <summary>index among the streams of its kind (N in "0:a:N")</summary>
        public int index;
        public string language;
        public string codec_name;
        public AVCodecID codec_id;
    }

    [Serializable]
    public class AudioStreamInfo : StreamInfo
    {
        public int Profile;
        public int Level;
    }

    [Serializable]
    public class VideoStreamInfo : StreamInfo
    {
        public int Profile;
        public int Level;
        /// <summary>codec time base (tbc), stream time base (tbn) and real frame rate (tbr)</summary>
        public double in_framerate_tbc;
        public double in_framerate_tbn;
        public double in_framerate_tbr;
    }

    /// <summary>
    /// One part of the input to keep; both times in microseconds.
    /// </summary>
    [Serializable]
    public class ClipTime
    {
        public long start_time;
        public long clip_duration;
    }

    /// <summary>
    /// An audio file to put on the video; duration in microseconds.
    /// </summary>
    [Serializable]
    public class ExternalAudioInfo
    {
        public string audio_path;
        public long duration;
    }
}
