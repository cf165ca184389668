using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using System.Timers;
using System.Xml.Linq;
using log4net;
using Zenvitor.Infrastructure.Extension;
using Zenvitor.Media.FFMpeg;
using Zenvitor.Net.Video;

namespace Zenvitor.VideoDownloadCapture.Download
{
    /// <summary>
    /// Settings handed to a downloader when it is created (none are read yet).
    /// </summary>
    public class DwonloaderPresetParams
    {
        /// <summary>Name for the output file (its extension comes from the download).</summary>
        public string FileName { get; set; }
    }

    /// <summary>
    /// One download task of the list. A run goes Start -> InterStartNew (Initialize -> InterInitialize
    /// on a worker, then the derived class's own download) and ends Done, Failed or stopped; Stop ->
    /// InterStop. Output and temp paths are reserved in ExistPaths, so two tasks never get the
    /// same; a task saves itself with SaveToXml and comes back through FromXml.
    /// </summary>
    public abstract class VideoDownloader : IEquatable<VideoDownloader>
    {
        public enum DownloadStatus
        {
            None,
            Initializing,
            Initialized,
            /// <summary>Stopped before its download began; starts again like a new task.</summary>
            Inited,
            Redirecting,
            Downloading,
            Merging,
            Converting,
            Stopped,
            UserCanceled,
            Done,
            Failed,
        }

        /// <summary>
        /// Snapshot for the speed computed every Frequency timer ticks.
        /// </summary>
        public class SpeedParameters
        {
            public SpeedParameters(int frequency, object syncRoot = null)
            {
                Frequency = frequency;
                SyncRoot = syncRoot ?? new object();
            }

            public object SyncRoot { get; private set; }
            public int Frequency { get; private set; }
            public int SequenceNumber { get; set; }
            public double Milliseconds { get; set; }
            public double Progress { get; set; }
            public long GetSize { get; set; }
        }

        /// <summary>
        /// What InterInitialize found; Initialize copies it onto the task.
        /// </summary>
        public class InitializeResult
        {
            public DownloadStatus Status { get; set; }
            public string FileName { get; set; }
            /// <summary>Bytes; 0 or less (long.MinValue) when unknown.</summary>
            public long Size { get; set; }
            public string Source { get; set; }
            public AggregateException Exception { get; set; }
        }

        /// <summary>
        /// The passive download engine, under the name the downloaders call it by.
        /// </summary>
        protected static class LibDownload
        {
            public static void StartDownload(VideoDownloadInformation info)
            {
                global::LibDownload.DownloadEngine.StartDownload(info);
            }

            public static void PauseDownload(VideoDownloadInformation info)
            {
                global::LibDownload.DownloadEngine.PauseDownload(info);
            }
        }

        private static readonly ILog s_log = LogManager.GetLogger(typeof(VideoDownloader));

        /// <summary>Addresses being fetched now; requests for them are not taken over again.</summary>
        public static readonly ConcurrentDictionary<string, object> ProcessingUrls = new ConcurrentDictionary<string, object>(StringComparer.OrdinalIgnoreCase);

        /// <summary>Output files and temp folders reserved by tasks (lock it to pick and add one).</summary>
        public static readonly ConcurrentDictionary<string, object> ExistPaths = new ConcurrentDictionary<string, object>(StringComparer.OrdinalIgnoreCase);

        /// <summary>Readers of saved tasks, tried in turn by FromXml; each returns null for an element not its own.</summary>
        public static readonly List<Func<XElement, ILog, VideoDownloader>> XmlLoaders = new List<Func<XElement, ILog, VideoDownloader>>
        {
            VideoDownloaderActive.LoadFromXml,
            VideoDownloaderPassive.LoadFromXml,
            VideoDownloaderTed.LoadFromXml,
            VideoDownloaderVimeo.LoadFromXml,
        };

        public static string XmlElementName { get; } = "Task";

        protected CancellationTokenSource _cts;
        protected System.Timers.Timer _timerSpeed = new System.Timers.Timer(500);
        protected DateTimeOffset _timeStart = DateTimeOffset.Now;
        protected TimeSpan _passedTimeOld;
        /// <summary>OutFile and TempPath are chosen and reserved.</summary>
        protected bool _specifyPath;
        /// <summary>Restored from the saved list: FileName and paths are kept.</summary>
        protected bool _lazyInitialized;
        protected Task _taskAfterDownload;
        protected VideoConvert videoConverter;
        protected long _allGetSize, _allExistSize, _totalSize;

        private readonly object statusLock = new object();
        private readonly StringBuilder logs = new StringBuilder();
        private DownloadStatus status = DownloadStatus.None;

        protected VideoDownloader(DwonloaderPresetParams dpParams = null)
        {
            PresetParams = dpParams;
            Mode = 0;
            OutputAsAudio = AppSettings.DownloadOutputType == 1;
            CreateTime = DateTime.Now;
            _timerSpeed.Elapsed += OnTimerSpeedElapsed;
        }

        /// <summary>Raised (on any thread) when Status changes.</summary>
        public event EventHandler StatusChanged;

        protected DwonloaderPresetParams PresetParams { get; private set; }

        public abstract string Url { get; }
        public abstract string RealUrl { get; }
        public abstract enumProtocolType VideoType { get; }
        public virtual enumVideoQuality Quality { get; protected set; } = enumVideoQuality.High;
        /// <summary>The intercepted address the task was made from.</summary>
        public string OriginalUrl { get; set; }

        public DownloadStatus Status
        {
            get { return status; }
            set
            {
                lock (statusLock)
                {
                    if (status == value)
                        return;
                    status = value;
                }
                if (value == DownloadStatus.Done || value == DownloadStatus.Failed)
                    WriteDownloadLogs();
                StatusChanged?.Invoke(this, EventArgs.Empty);
            }
        }

        /// <summary>0..1.</summary>
        public double Progress { get; set; }
        /// <summary>Bytes.</summary>
        public long Size { get; set; }
        /// <summary>Bytes per second; -1 after the end, long.MinValue while unknown.</summary>
        public long Speed { get; set; }
        public string FileName { get; set; }
        public string OutFile { get; set; }
        /// <summary>The task's own temp folder.</summary>
        public string TempPath { get; set; }
        public int Mode { get; set; }
        /// <summary>Host of the page, without "www.".</summary>
        public string Source { get; set; }
        public bool OutputAsAudio { get; set; }
        public TimeSpan PassedTime { get; set; }
        /// <summary>Media duration of the output in seconds, 0 when unknown.</summary>
        public long Duration { get; set; }
        public DateTime CreateTime { get; set; }
        public DateTime CompleteTime { get; set; }
        public AggregateException Exception { get; set; }

        public string FileTitle { get { return Path.GetFileNameWithoutExtension(FileName ?? string.Empty); } }
        /// <summary>Extension of FileName without the dot.</summary>
        public string FileExt { get { return (Path.GetExtension(FileName ?? string.Empty) ?? string.Empty).TrimStart('.'); } }
        /// <summary>Root of the tasks' temp folders.</summary>
        public string CacheDir { get { return Path.Combine(AppSettings.UserAppDataPath, "DownloadCache"); } }

        /// <summary>A run is under way (not ended, stopped or failed).</summary>
        public bool IsRunning
        {
            get
            {
                var s = Status;
                return s == DownloadStatus.Initializing || s == DownloadStatus.Initialized || s == DownloadStatus.Redirecting
                    || s == DownloadStatus.Downloading || s == DownloadStatus.Merging || s == DownloadStatus.Converting;
            }
        }

        public bool IsDone { get { return Status == DownloadStatus.Done; } }

        #region Start, stop

        /// <summary>Starts a new run, or resumes a stopped or failed one; a running or finished task is left alone.</summary>
        public void Start()
        {
            if (IsRunning || IsDone)
                return;
            var ldr = this as ILibDownloader;
            if (ldr != null)
                global::LibDownload.DownloadEngine.Register(ldr);
            _cts = new CancellationTokenSource();
            _passedTimeOld = PassedTime;
            _timeStart = DateTimeOffset.Now;
            Exception = null;
            Speed = long.MinValue;
            AddToLogs(string.Format("Start: {0} @ {1}", GetType().Name, Url));
            _timerSpeed.Start();
            InterStartNew();
        }

        /// <summary>
        /// Stops a running task. With canRestart the task can be started again (Stopped), else it
        /// ends UserCanceled.
        /// </summary>
        public void Stop(bool canRestart = true)
        {
            if (!IsRunning)
                return;
            var cts = _cts;
            if (cts != null)
                cts.Cancel();
            InterStop(canRestart);
            _timerSpeed.Stop();
            PassedTime = _passedTimeOld + (DateTimeOffset.Now - _timeStart);
            var s = Status;
            if (s == DownloadStatus.Initializing || s == DownloadStatus.Initialized || s == DownloadStatus.Redirecting || s == DownloadStatus.Downloading)
                Status = canRestart ? DownloadStatus.Stopped : DownloadStatus.UserCanceled;
            Speed = -1;
            AddToLogs("Stop: " + Status);
            WriteDownloadLogs();
        }

        /// <summary>Stops the task and starts it again.</summary>
        public void Restart()
        {
            Stop(true);
            Start();
        }

        /// <summary>
        /// Ends the task for good: stops it, releases its engine jobs and reserved paths and removes
        /// its temp folder; with deleteFile the output file too.
        /// </summary>
        public void Delete(bool deleteFile)
        {
            Stop(false);
            DisposeDownloadInfo();
            try
            {
                if (!string.IsNullOrEmpty(TempPath) && Directory.Exists(TempPath))
                    Directory.Delete(TempPath, true);
                if (deleteFile && !string.IsNullOrEmpty(OutFile) && File.Exists(OutFile))
                    File.Delete(OutFile);
            }
            catch (Exception ex)
            {
                s_log.ErrorFormat("Error deleting task files: {0}, {1}.", OutFile, ex.Message);
            }
            object o;
            if (OutFile != null)
                ExistPaths.TryRemove(OutFile, out o);
            if (TempPath != null)
                ExistPaths.TryRemove(TempPath, out o);
        }

        /// <summary>
        /// Sets Initializing, runs InterInitialize on a worker and copies its result onto the task
        /// before the returned Task completes. Never faults; a stop meanwhile keeps the stop.
        /// </summary>
        protected Task Initialize(CancellationToken token)
        {
            Status = DownloadStatus.Initializing;
            return Task.Run(() =>
            {
                InitializeResult result;
                try
                {
                    result = InterInitialize() ?? new InitializeResult { Status = DownloadStatus.Failed };
                }
                catch (Exception ex)
                {
                    AddToLogs("Initialize: Failed, Exception=" + ex);
                    result = new InitializeResult { Status = DownloadStatus.Failed, Exception = new AggregateException(ex) };
                }
                if (token.IsCancellationRequested)
                    return;
                if (result.Exception != null)
                    Exception = result.Exception;
                if (!string.IsNullOrEmpty(result.FileName) && !string.IsNullOrEmpty(PresetParams?.FileName))
                    result.FileName = GetFileNameFromSuggested(Path.GetFileNameWithoutExtension(PresetParams.FileName), Path.GetExtension(result.FileName));
                if (!string.IsNullOrEmpty(result.FileName) && (!_lazyInitialized || string.IsNullOrEmpty(FileName)))
                    FileName = result.FileName;
                if (result.Size > 0)
                    Size = result.Size;
                if (!string.IsNullOrEmpty(result.Source))
                    Source = result.Source;
                Status = result.Status;
            });
        }

        protected abstract InitializeResult InterInitialize();

        /// <summary>Begins the run; Start has made _cts, set the start time and started the speed timer.</summary>
        protected abstract void InterStartNew();

        protected abstract void InterStop(bool canRestart);

        /// <summary>Releases what the task holds in the download engine.</summary>
        protected virtual void DisposeDownloadInfo()
        {
            _timerSpeed.Stop();
            var ldr = this as ILibDownloader;
            if (ldr != null)
                global::LibDownload.DownloadEngine.Unregister(ldr);
        }

        protected abstract void OnTimerSpeedElapsed(object sender, ElapsedEventArgs e);

        protected static void StartDownload(VideoDownloadInformation info)
        {
            LibDownload.StartDownload(info);
        }

        protected static void PauseDownload(VideoDownloadInformation info)
        {
            LibDownload.PauseDownload(info);
        }

        #endregion

        #region Paths, names, logs

        /// <summary>A free path for FileName in the output folder, avoiding the reserved paths.</summary>
        protected string GetOutputFilePath()
        {
            var name = string.IsNullOrEmpty(FileName) ? "video.mp4" : FileName;
            return AppSettings.DownloadOutputDir.GetValidPath(name, ExistPaths.Keys.ToArray());
        }

        public string GetFileNameFromSuggested(string title, string extNoDot)
        {
            title = FileNameHelper.RemoveErrorChars(title);
            if (string.IsNullOrEmpty(title))
                title = "video";
            if (title.Length > 60)
                title = title.Substring(0, 60);
            return string.IsNullOrEmpty(extNoDot) ? title : title + "." + extNoDot.TrimStart('.');
        }

        protected void SetCompleteTimeAndDuration()
        {
            CompleteTime = DateTime.Now;
            Duration = ProbeDurationSeconds(OutFile);
        }

        private static long ProbeDurationSeconds(string file)
        {
            try
            {
                if (string.IsNullOrEmpty(file) || !File.Exists(file))
                    return 0;
                var task = new ConvertTask { in_file = file, out_file = Path.GetTempFileName() };
                try
                {
                    if (CommonClass.CheckInputMedia(task, false) < 0)
                        return 0;
                }
                finally
                {
                    File.Delete(task.out_file);
                }
                return task.duration > 0 ? task.duration / 1000000 : 0;
            }
            catch (Exception ex)
            {
                s_log.WarnFormat("Could not read the duration of {0}: {1}", file, ex.Message);
                return 0;
            }
        }

        public void AddToLogs(string text)
        {
            lock (logs)
                logs.AppendFormat("{0:HH:mm:ss.fff} {1}", DateTime.Now, text).AppendLine();
        }

        /// <summary>Writes the task's collected lines to the program log and clears them.</summary>
        public void WriteDownloadLogs()
        {
            string text;
            lock (logs)
            {
                text = logs.ToString();
                logs.Clear();
            }
            if (text.Length > 0)
                s_log.InfoFormat("Task {0} ({1}):{2}{3}", FileName, Url, Environment.NewLine, text.TrimEnd());
        }

        #endregion

        #region Conversion callbacks (VideoFileHelper.ConvertVideoToAudio)

        /// <summary>The audio file is written; <paramref name="file"/> is the converted input, removed now.</summary>
        protected void OnConvertingFinished(string file)
        {
            try
            {
                if (!string.IsNullOrEmpty(file) && File.Exists(file) && !string.Equals(file, OutFile, StringComparison.OrdinalIgnoreCase))
                    File.Delete(file);
                Size = new FileInfo(OutFile).Length;
            }
            catch (Exception ex)
            {
                s_log.WarnFormat("After converting {0}: {1}", file, ex.Message);
            }
            Progress = 1;
            Speed = -1;
            SetCompleteTimeAndDuration();
            AddToLogs("Converting: finished.");
            Status = DownloadStatus.Done;
        }

        protected void OnConvertingError()
        {
            AddToLogs("Converting: error.");
            Status = DownloadStatus.Failed;
        }

        protected void OnConvertingProgress(double progress)
        {
            if (!double.IsNaN(progress) && !double.IsInfinity(progress))
                Progress = progress.EnsureRange(0, 1);
        }

        #endregion

        #region Saving

        protected abstract XElement SaveToXml();

        /// <summary>The task as an element of the saved list, or null when it has nothing to save.</summary>
        public XElement ToXml()
        {
            return SaveToXml();
        }

        /// <summary>A task from a saved element (see XmlLoaders), its paths reserved again; null when none reads it.</summary>
        public static VideoDownloader FromXml(XElement element, ILog log)
        {
            foreach (var loader in XmlLoaders)
            {
                var downloader = loader(element, log);
                if (downloader == null)
                    continue;
                if (downloader._specifyPath)
                {
                    if (!string.IsNullOrEmpty(downloader.OutFile))
                        ExistPaths.TryAdd(downloader.OutFile, null);
                    if (!string.IsNullOrEmpty(downloader.TempPath))
                        ExistPaths.TryAdd(downloader.TempPath, null);
                }
                return downloader;
            }
            return null;
        }

        /// <summary>Reads the saved "Done" value: "1" Done, "-1" Failed, anything else a stopped task.</summary>
        public static DownloadStatus GetStatusFromXmlStr(string value)
        {
            switch ((value ?? string.Empty).Trim())
            {
                case "1": return DownloadStatus.Done;
                case "-1": return DownloadStatus.Failed;
                default: return DownloadStatus.Stopped;
            }
        }

        #endregion

        public virtual bool Equals(VideoDownloader other)
        {
            return !ReferenceEquals(other, null) && other.GetType() == GetType() && other.Quality == Quality;
        }

        public override bool Equals(object obj)
        {
            return Equals(obj as VideoDownloader);
        }

        public override int GetHashCode()
        {
            return ((int)Quality * 397) ^ (Url ?? string.Empty).GetHashCode();
        }
    }
}
