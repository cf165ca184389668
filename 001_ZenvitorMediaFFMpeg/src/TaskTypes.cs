using System;

namespace Zenvitor.Media.FFMpeg
{
    /// <summary>
    /// What a ConvertTask does; ConvertTask.GetCmdargv builds the command for each kind.
    /// </summary>
    public enum ConvertType
    {
        Normal,
        CaptureImage,
        ExtracSubtitle,
        ContactFiles,
        ContactVideoandAudio,
        Convert3D,
        VideotoGIF
    }

    /// <summary>
    /// Which streams a join needs; VideoAndAudio holds both flags.
    /// </summary>
    [Flags]
    public enum ConcatType
    {
        none = 0,
        Video = 1,
        Audio = 2,
        VideoAndAudio = Video | Audio
    }

    /// <summary>
    /// State of a conversion. Finish, Error and Converting are other names of TASK_FINISH,
    /// TASK_ERROR and TASK_PROCESS.
    /// </summary>
    public enum Taskstate
    {
        TASK_PROCESS,
        TASK_FINISH,
        TASK_ERROR,
        TASK_STOP,
        Converting = TASK_PROCESS,
        Finish = TASK_FINISH,
        Error = TASK_ERROR
    }

    /// <summary>
    /// Progress of a conversion. currentTime and duration are in microseconds, elapsed_time and
    /// remaining_time in milliseconds.
    /// </summary>
    public class Progress_EventData
    {
        public double currentTime;
        public double duration;
        public Taskstate taskstate;
        public long elapsed_time;
        public long remaining_time;
    }

    public delegate void VideoProgressEventHandler(Progress_EventData data, EventArgs e);
}
