/*
 * Downloads a Vimeo clip in three steps: it scrapes the page for an embedded JSON config, follows
 * the player config to a master.json manifest, and picks one video stream and one audio stream
 * from that manifest. InterInitialize resolves the two stream addresses into the audioUri and
 * videoUri fields and reports the file name and summed size. InterStartNew must run after it. It
 * fetches both streams in parallel into numbered temp files, then chains continuations that judge
 * completion, merge video with audio (or merge and convert to audio) and set the final status. The
 * shared counters _totalSize, _allGetSize and _allExistSize link the download tasks to the
 * progress timer and to the completion check.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net;
using System.Text.RegularExpressions;
using System.Threading;
using System.Threading.Tasks;
using System.Threading.Tasks.Schedulers;
using System.Timers;
using System.Xml.Linq;
using Zenvitor.Infrastructure.Extension;
using Zenvitor.Net.Video;
using Zenvitor.Utils.VideoGrabber;
using LibDownload;
using log4net;
using Newtonsoft.Json;

namespace Zenvitor.VideoDownloadCapture.Download
{
    /// <summary>
    /// Overrides the VideoDownloader hooks for Vimeo page URLs. Status, _cts, ExistPaths,
    /// ProcessingUrls and the size counters used below are inherited members.
    /// </summary>
    public class VideoDownloaderVimeo : VideoDownloader
    {
        private readonly log4net.ILog log = LogManager.GetLogger(typeof(VideoDownloaderVimeo));
        /// <summary>
        /// Marker text that comes just before the clip JSON in the page source. InterInitialize
        /// cuts the page right after it.
        /// </summary>
        private readonly string clipDetailsSeeker = "window.vimeo.clip_page_config = ";

        /// <summary>
        /// Page URL given at construction. Equals, GetHashCode and SaveToXml use it as the
        /// download's identity, and each Inter* method returns early when it is empty.
        /// </summary>
        private readonly string urlVimeo;
        private readonly enumVideoQuality quality;

        /// <summary>
        /// Absolute addresses of the chosen audio and video streams. InterInitialize fills them and
        /// InterStartNew reads them, so initialization must succeed before a download starts.
        /// </summary>
        private Uri audioUri;
        private Uri videoUri;

        /// <summary>
        /// Limits how often OnTimerSpeedElapsed recomputes speed. Its SyncRoot also serializes the
        /// timer ticks.
        /// </summary>
        private SpeedParameters speedParameters = new SpeedParameters(4, null);

        /// <summary>
        /// Lets at most three per-stream download tasks run at once. Each task blocks its thread
        /// until its stream is fully read, so this also caps the threads held.
        /// </summary>
        private readonly LimitedConcurrencyLevelTaskScheduler taskScheduler
            = new LimitedConcurrencyLevelTaskScheduler(3);

        public override enumVideoQuality Quality => quality;

        /// <summary>
        /// No redirect resolution is done, so the real URL is the page URL itself.
        /// </summary>
        public override string RealUrl => Url;

        public override string Url => urlVimeo ?? string.Empty;

        public override enumProtocolType VideoType => enumProtocolType.Common;

        public VideoDownloaderVimeo(string url, enumVideoQuality quality = enumVideoQuality.High, DwonloaderPresetParams dpParams = null)
                : base(dpParams)
        {
            // An empty URL is rejected up front, so any constructed instance has a non-empty
            // urlVimeo.
            if (string.IsNullOrEmpty(url))
            {
                throw new ArgumentNullException("Empty url dpParams!");
            }
            urlVimeo = url;
            this.quality = quality;
            // Audio-only output is fixed at construction when the global setting equals 1.
            // LoadFromXml later overwrites it with the saved flag.
            OutputAsAudio = (AppSettings.DownloadOutputType == 1);
            Source = UrlHelper.GetHostShort(url);

            AddToLogs($"Active constructor: {Quality} @ {Url} -> {FileName}");
        }
        public override bool Equals(VideoDownloader other)
        {
            // Instances of other downloader types never compare equal, even with the same URL. Two
            // Vimeo downloaders match when the base comparison agrees and their page URLs are
            // equal ordinally.
            if (!(other is VideoDownloaderVimeo o))
            {
                return false;
            }
            return base.Equals(o) && string.Equals(urlVimeo, o.urlVimeo);
        }
        public override int GetHashCode()
        {
            // Mixes quality with the URL hash. For example, a quality whose numeric value is 2
            // contributes 794 before the XOR, and a null URL contributes 0.
            return ((int)Quality * 397) ^ (urlVimeo != null ? urlVimeo.GetHashCode() : 0);
        }

        /// <summary>
        /// Makes three blocking fetches in order: the page, the player config, then the master.json
        /// manifest. It derives the stream URIs and the total size from the manifest, and turns any
        /// exception into a Failed result that carries it.
        /// </summary>
        protected override InitializeResult InterInitialize()
        {
            if (string.IsNullOrEmpty(urlVimeo))
            {
                log.Error("Vimeo url is empty.");
                return new InitializeResult { Status = DownloadStatus.Failed };
            }

            try
            {
                AddToLogs($"Initialize: Getting video info...");

                // Blocks on the async fetch with .Result, so an error here surfaces as an
                // AggregateException and lands in the catch below.
                string htmlCode = UrlHelper.GetWebpageSourceCodeAsync(urlVimeo).Result;
                if (!htmlCode.Contains(clipDetailsSeeker))
                {
                    AddToLogs($"Initialize: Clip detail seeker not found. Failed.");
                    return new InitializeResult { Status = DownloadStatus.Failed };
                }
                // Keeps only the text after the marker, then cuts just past the first '};'. The
                // '}' stays, so the remaining string is a single JSON object for the deserializer.
                htmlCode = htmlCode.Substring(htmlCode.IndexOf(clipDetailsSeeker) + clipDetailsSeeker.Length);
                htmlCode = htmlCode.Remove(htmlCode.IndexOf("};") + 1);
                var clipsInfo = JsonConvert.DeserializeObject<VimeoInfo>(htmlCode);

                //get json url
                string configCode = UrlHelper.GetWebpageSourceCodeAsync(clipsInfo.player.config_url).Result;
                // Skips past the "request" key, which is 9 characters with its quotes, and takes
                // the first https URL ending in /master.json after it. The lazy match stops at the
                // first such ending.
                string requestCode = configCode.Substring(configCode.IndexOf("\"request\"") + 9);
                string pattern = @"https://.*?/master\.json";
                Match regexResult = Regex.Match(requestCode, pattern);
                string jsonUrl = regexResult.Success ? regexResult.Value : null;
                string jsonCode = UrlHelper.GetWebpageSourceCodeAsync(jsonUrl).Result;
                VimeoClipDetails clipsDetails = JsonConvert.DeserializeObject<VimeoClipDetails>(jsonCode);

                // Checked after the network round trips, so a stop issued during initialization
                // ends here instead of producing an Initialized result.
                if (Status == DownloadStatus.Stopped)
                {
                    return new InitializeResult { Status = DownloadStatus.Stopped };
                }

                Uri baseUri = new Uri(new Uri(jsonUrl), clipsDetails.base_url);
                // The title is stripped of characters that are invalid in file names and given the
                // mp4 extension. GetFileNameFromSuggested then produces the name used.
                string fileName = GetFileNameFromSuggested(FileNameHelper.RemoveErrorChars(clipsInfo.clip.title), "mp4");

                long videoSize = 0;
                var video = GetBestVideo(clipsDetails.video, out videoSize);
                if (video != null)
                {
                    videoUri = new Uri(baseUri, video.base_url);
                }

                long audioSize = 0;
                var audio = GetBestAudio(clipsDetails.audio, out audioSize);
                if (audio != null)
                {
                    audioUri = new Uri(baseUri, audio.base_url);
                }

                // The reported size is the sum of both chosen streams' segment sizes, so it is
                // known before any byte is fetched.
                long size = videoSize + audioSize;
                // Both streams are required, since InterStartNew dereferences both URIs when it
                // builds its download tasks.
                if (videoUri == null || audioUri == null)
                {
                    AddToLogs($"Initialize: No video or audio found. Failed.");
                    return new InitializeResult { Status = DownloadStatus.Failed };
                }

                // Gather information
                AddToLogs($"Initialize: finished.");
                return new InitializeResult
                {
                    Status = DownloadStatus.Initialized,
                    FileName = fileName,
                    Size = size,
                    Source = Source
                };
            }
            catch (Exception ex)
            {
                AddToLogs($"Initialize: Failed, Exception={ex}");

                // Failures are returned, not thrown, so callers learn the outcome only from the
                // result's Status and Exception.
                return new InitializeResult { Status = DownloadStatus.Failed, Exception = new AggregateException(ex) };
            }
        }

        /// <summary>
        /// Deserialization targets for Newtonsoft.Json. Lower-case property names mirror the JSON
        /// keys, and keys with no matching property are skipped under default settings.
        /// </summary>
        private class VimeoClipsegment
        {
            /// <summary>
            /// Byte size of one segment. Summing these gives a stream's size.
            /// </summary>
            public long size { get; set; }
        }
        private class VimeoClipAudio
        {
            public int bitrate { get; set; }
            public string base_url { get; set; }
            public IEnumerable<VimeoClipsegment> segments { get; set; }
        }
        private class VimeoClipVideo
        {
            public int width { get; set; }
            public int height { get; set; }
            public string base_url { get; set; }
            public IEnumerable<VimeoClipsegment> segments { get; set; }
        }
        /// <summary>
        /// Root of master.json: a base_url plus the candidate video and audio streams.
        /// </summary>
        private class VimeoClipDetails
        {
            public string clip_id { get; set; }
            public string base_url { get; set; }
            public IEnumerable<VimeoClipVideo> video { get; set; }
            public IEnumerable<VimeoClipAudio> audio { get; set; }
        }
        private class VimeoPlayer
        {
            public string config_url { get; set; }
        }
        private class VimeoClip
        {
            public string title { get; set; }
        }
        /// <summary>
        /// Root of the clip JSON cut from the page. clip supplies the title and player supplies the
        /// config URL.
        /// </summary>
        private class VimeoInfo
        {
            public VimeoClip clip { get; set; }
            public VimeoPlayer player { get; set; }
        }
        /// <summary>
        /// Sorts candidates by width, ascending, and takes the narrowest one at or above the
        /// quality's threshold: Highest 2160, Medium 1280, Low 640, High and any other value 1920.
        /// If none reaches it, the widest is used. For widths 640, 1280 and 1920, Highest picks
        /// 1920 because none reaches 2160, while Medium picks 1280.
        /// </summary>
        private VimeoClipVideo GetBestVideo(IEnumerable<VimeoClipVideo> videoItems, out long videoSize)
        {
            videoItems = videoItems.OrderBy(v => v.width);

            VimeoClipVideo result = null;
            switch (quality)
            {
                case enumVideoQuality.Highest:
                    result = videoItems.FirstOrDefault(v => v.width >= 2160);
                    break;
                case enumVideoQuality.Medium:
                    result = videoItems.FirstOrDefault(v => v.width >= 1280);
                    break;
                case enumVideoQuality.Low:
                    result = videoItems.FirstOrDefault(v => v.width >= 640);
                    break;
                default:
                    result = videoItems.FirstOrDefault(v => v.width >= 1920);
                    break;
            }
            if (result == null)
            {
                result = videoItems.Last();
            }

            // The reported size is the sum of the chosen stream's segment sizes.
            videoSize = 0;
            if (result != null)
            {
                foreach (var segment in result.segments)
                {
                    videoSize += segment.size;
                }
            }
            return result;
        }
        /// <summary>
        /// Picks the stream with the highest bitrate. The strict comparison keeps the first of
        /// equal bitrates, and only a bitrate above 0 is chosen, so an empty list or all-zero
        /// bitrates give null and InterInitialize fails. For bitrates 128000, 192000 and 192000,
        /// the second entry is picked.
        /// </summary>
        private VimeoClipAudio GetBestAudio(IEnumerable<VimeoClipAudio> audioItems, out long audioSize)
        {
            VimeoClipAudio result = null;
            int tempMax = 0;
            foreach (var audio in audioItems)
            {
                if (audio.bitrate > tempMax)
                {
                    result = audio;
                    tempMax = audio.bitrate;
                }
            }

            audioSize = 0;
            if (result != null)
            {
                foreach (var segment in result.segments)
                {
                    audioSize += segment.size;
                }
            }

            return result;
        }

        /// <summary>
        /// Calls Initialize and, in its continuation, reserves paths, starts the two stream
        /// downloads and chains the post-download pipeline, storing the pipeline's tail in
        /// _taskAfterDownload. It returns at once without waiting.
        /// </summary>
        protected override void InterStartNew()
        {
            // Start Downloading
            if (string.IsNullOrEmpty(urlVimeo))
            {
                return;
            }

            // The counters are reset so progress and the completion check cover only this run.
            // Existing partial files are added back as each part task is created.
            _allGetSize = _allExistSize = _totalSize = 0;
            // create
            Initialize(_cts.Token).ContinueWith(taskInitialize =>
            {
                // The outcome is read from Status, not from the task. A failed initialization ends
                // here, and the trailing continuation writes the logs.
                if (Status == DownloadStatus.Failed)
                {
                    log.Error($"Init failed, will not start downloading.");
                    return;
                }

                AddToLogs($"Start: Trying starting.");
                Status = DownloadStatus.Downloading;

                // Output and temp paths are chosen once per downloader and reserved in the shared
                // ExistPaths under its lock, so downloaders starting together cannot pick the same
                // names. On later starts, _specifyPath keeps the earlier paths so the partial
                // files can be resumed.
                lock (ExistPaths)
                {
                    if (!_specifyPath)
                    {
                        OutFile = GetOutputFilePath();
                        ExistPaths.TryAdd(OutFile, null);
                        FileName = Path.GetFileName(OutFile) ?? FileName;
                        TempPath = CacheDir.GetValidPath(FileName, ExistPaths.Keys.ToArray());
                        ExistPaths.TryAdd(TempPath, null);
                        _specifyPath = true;
                    }
                }
                // TempPath is used as a folder that holds the numbered part files.
                string folder = TempPath;

                if (!Directory.Exists(folder))
                {
                    try
                    {
                        Directory.CreateDirectory(folder);
                    }
                    catch (Exception ex)
                    {
                        AddToLogs($"Start: Failed to create temp folder:{folder}");
                        log.ErrorFormat(@"Failed to create temp folder, {0}, {1}.", folder, ex.Message);
                        Status = DownloadStatus.Failed;
                        return;
                    }
                }

                AddToLogs($"Start: begin vimeo. OutFile={OutFile}");

                // Get Download Tasks
                var tasks = GetDownloadTasksFromUrls(new string[] { videoUri.AbsoluteUri, audioUri.AbsoluteUri }, folder);
                // Video is index 0 and audio index 1, so their parts are 000000.temp and
                // 000001.temp. The merge step relies on this name order.
                if (tasks == null || tasks.Length == 0)
                {
                    AddToLogs($"Start: No download task get, stopped.");
                    Status = DownloadStatus.Failed;
                    return;
                }

                // ContinueWhenAll runs with no token on the default scheduler, so the outcome step
                // gets every inner task whether it finished, failed or was cancelled. The end of
                // the chain is stored so InterStop can wait for it.
                _taskAfterDownload= Task.Factory.ContinueWhenAll(tasks, innerTasks => innerTasks, CancellationToken.None, TaskContinuationOptions.None, TaskScheduler.Default)
                // process result donwload
                .ContinueWith(task =>
                {
                    var innerTasks = task.Result;
                    // set downloading
                    DownloadStatus partsStatus;
                    var totalSize = Interlocked.Read(ref _totalSize);
                    // Completion is judged by bytes, not by task states: bytes read now plus bytes
                    // kept from earlier runs must reach the total the servers announced. For
                    // example, a 5000-byte part resumed from a 1000-byte file counts 999 existing
                    // bytes plus 4001 fetched ones. A zero total means no size was reported, and
                    // it never counts as complete.
                    if (Interlocked.Read(ref _allGetSize) + _allExistSize >= totalSize && totalSize > 0)
                    {
                        //至此，基本文件已经下载完成
                        Size = totalSize;
                        partsStatus = DownloadStatus.Merging;
                        AddToLogs($"Start: end. need merge.");
                    }
                    else if (innerTasks.Any(item => item.IsFaulted))
                    {
                        partsStatus = DownloadStatus.Failed;
                        // The run is Failed only when bytes are short and some task faulted; all
                        // their exceptions are gathered. Short with no faults is treated as
                        // stopped.
                        Exception = new AggregateException(innerTasks.Where(item => item.IsFaulted).Select(item => item.Exception));
                        AddToLogs($"Start: end. Exception={Exception}");
                    }
                    else
                    {
                        partsStatus = DownloadStatus.Stopped;
                        AddToLogs($"Start: end.");
                    }
                    Status = partsStatus;

                    // Cancelled or faulted tasks give an empty name instead of having Result read,
                    // which would throw. The merge step drops those names through File.Exists.
                    return new { Status = partsStatus, Files = innerTasks.Select(item => item.IsCanceled || item.IsFaulted ? string.Empty : item.Result) };
                }, _cts.Token)
                // Merge download parts, or Convert to audio format.
                .ContinueWith(o =>
                {
                    // Any outcome other than Merging passes straight through to the final step.
                    if (o.Result.Status != DownloadStatus.Merging)
                    {
                        return o.Result.Status;
                    }

                    // Sorting by path puts the video part 000000.temp before the audio part
                    // 000001.temp, the order in which MergeDownloadFiles passes them to the
                    // merger.
                    var fileList = o.Result.Files.Where(File.Exists).OrderBy(s => s).ToList();

                    DownloadStatus res;
                    if (!OutputAsAudio)
                    {
                        res = MergeDownloadFiles(fileList, folder, OutFile);
                        if (res != DownloadStatus.Done)
                        {
                            return res;
                        }
                        SetCompleteTimeAndDuration();
                        return DownloadStatus.Done;
                    }

                    // For audio output, the merged media first goes to a .tmp file named from the
                    // title in the output directory, and that file feeds the converter.
                    var mediaTempFile = Path.Combine(AppSettings.DownloadOutputDir, $"{FileTitle}.tmp.{FileExt}");

                    res = MergeDownloadFiles(fileList, folder, mediaTempFile);
                    if (res != DownloadStatus.Done)
                    {
                        return res;
                    }

                    Status = DownloadStatus.Converting;
                    try
                    {
                        // The target extension comes from settings in lower case, or mp3 when
                        // unset. OutFile and FileName both change so the saved record matches the
                        // converted file.
                        var outExt = string.IsNullOrEmpty(AppSettings.DownloadAudioFormat)
                            ? "mp3"
                            : AppSettings.DownloadAudioFormat.ToLower();
                        OutFile = Path.ChangeExtension(OutFile, outExt);
                        FileName = Path.ChangeExtension(FileName, outExt);

                        AddToLogs($"Converting: video={mediaTempFile}, audio={OutFile}");
                        bool finished = false;
                        // A false return is a hard failure. finished set to true means the
                        // converter had nothing to do and the download is complete. Otherwise the
                        // current status, Converting, is returned and this step does not mark the
                        // download done.
                        if (!VideoFileHelper.ConvertVideoToAudio(mediaTempFile, OutFile, ref videoConverter, out finished,
                            OnConvertingFinished, OnConvertingError, OnConvertingProgress))
                        {
                            AddToLogs($"Converting: failed");
                            return DownloadStatus.Failed;
                        }
                        if (finished)
                        {
                            AddToLogs($"Converting: finished, no coverting needed.");
                            SetCompleteTimeAndDuration();
                            return DownloadStatus.Done;
                        }
                    }
                    catch (Exception ex)
                    {
                        //扩展名：异常处理原则：每个函数中尽可能处理掉所有异常（如果可行的话），同时也要记录日志。
                        log.ErrorFormat(@"Error in convert video to audio, {0}, {1}.", mediaTempFile,
                            ex.Message);
                        return DownloadStatus.Failed;
                    }
                    return Status;
                }, _cts.Token, TaskContinuationOptions.OnlyOnRanToCompletion, TaskScheduler.Default)
                .ContinueWith(task =>
                {
                    // Final step: stops the speed timer, copies the chain's result into Status
                    // and, for Done or Failed, forces the final progress and an average speed.
                    _timerSpeed.Stop();
                    Exception e = null;
                    int trycount = 100;
                    // Reading task.Result is retried up to 100 times, and the last exception, if
                    // any, is logged below.
                    while (trycount-- > 0)
                    {
                        try
                        {
                            Status = task.Result;
                            //强制完成进度条和速度
                            if ((Status == DownloadStatus.Done) || (Status == DownloadStatus.Failed))
                            {
                                if (Status == DownloadStatus.Done)
                                {
                                    Progress = 1;
                                }
                                // PassedTime falls back to the time since this run started when
                                // the timer never set it.
                                if (PassedTime <= TimeSpan.Zero)
                                {
                                    PassedTime = DateTimeOffset.Now - _timeStart;
                                }

                                if (PassedTime > TimeSpan.Zero && Size > 0)
                                {
                                    // Average speed in bytes per second over the whole run. For
                                    // example, Size 50,000,000 at Progress 1 over 20,000 ms gives
                                    // 2,500,000.
                                    Speed = Convert.ToInt64(Progress * Size * 1000d / PassedTime.TotalMilliseconds);
                                }
                            }
                            e = null;
                        }
                        catch (Exception ex)
                        {
                            e = ex;
                            continue;
                        }
                        break;
                    }
                    AddToLogs(e == null ? "Start: end vimeo." : string.Format("Start: end vimeo. Exception={0}", e));
                    WriteDownloadLogs();
                }, _cts.Token);
            }, _cts.Token, TaskContinuationOptions.NotOnFaulted, TaskScheduler.Default).ContinueWith(task =>
            {
                // Tail of the initialization chain. When initialization, folder creation or task
                // creation left the status Failed, the download chain never reached its own final
                // step, so the timer is stopped and the logs are written here.
                if (Status == DownloadStatus.Failed)
                {
                    _timerSpeed.Stop();
                    WriteDownloadLogs();
                }
            });
        }
        /// <summary>
        /// Cancels only while initializing or downloading, setting the status to Inited when a
        /// restart is allowed and Stopped otherwise. During conversion it asks the converter to
        /// stop instead.
        /// </summary>
        protected override void InterStop(bool canRestart)
        {
            if (Status == DownloadStatus.Initializing || Status == DownloadStatus.Initialized ||
                Status == DownloadStatus.Redirecting || Status == DownloadStatus.Downloading)
            {
                if (!string.IsNullOrEmpty(urlVimeo))
                {
                    if (_cts != null)
                    {
                        // 已经开始下载，发出停止命令
                        _cts.Cancel();
                        // _cts is cleared after the cancel. Read loops already running still see
                        // the cancellation through the token source they captured when they began.
                        _cts = null;
                    }
                }
                Status = (canRestart) ? DownloadStatus.Inited : DownloadStatus.Stopped;
            }
            else if (Status == DownloadStatus.Converting)
            {
                if (videoConverter != null)
                {
                    videoConverter.StopConvert();
                }
                Status = DownloadStatus.Stopped;
            }
            _timerSpeed.Stop();
            // Blocks until the post-download chain has run, so merging or cleanup cannot overlap a
            // following start. Exceptions from the chain, including cancellation, are swallowed.
            if (_taskAfterDownload != null)
            {
                // 如果_taskAfterDownload已经在处理中，需要等待处理完成后再继续。
                try
                {
                    _taskAfterDownload.Wait();
                }
                catch { }
            }
        }

        /// <summary>
        /// Builds one task that streams url into folder/NNNNNN.temp, resuming from any partial
        /// file, and returns that final path. Bytes are written to the same name with a trailing
        /// underscore and moved into place only when the stream ends normally. Returns null, not a
        /// task, for empty inputs.
        /// </summary>
        private Task<string> GetDownloadTaskFromUrl(string url, string folder, int index = 0)
        {
            if (string.IsNullOrEmpty(url) || string.IsNullOrEmpty(folder))
            {
                return null;
            }
            var targetFilePath = Path.Combine(folder, $"{index:000000}.temp");
            var tempFile = $"{targetFilePath}_";
            // A finished part from an earlier run is turned back into a partial file, so it is
            // fetched again from its last byte instead of being reused as is.
            if (File.Exists(targetFilePath))
            {
                try { File.Delete(tempFile); } catch { }
                try { File.Move(targetFilePath, tempFile); } catch { }
            }
            if (File.Exists(tempFile))
            {
                // Bytes already on disk count as existing, minus the last byte, which the ranged
                // request fetches again. A 1000-byte partial file counts 999.
                var tempFileLength = new FileInfo(tempFile).Length;
                if (tempFileLength > 0)
                {
                    _allExistSize += (tempFileLength - 1);
                }
            }

            // Get a download task
            return Task.Factory.StartNew(() =>
            {
                // Runs on the limited scheduler with the run's token, so after cancellation, parts
                // that have not begun are not started.
                var webClient = new XWebClient { UserAgent = UserAgent.Chrome };
                webClient.GotResponseUri += (sender, args) =>
                {
                    AddToLogs($"Start: Index={index}, ResponseUri={args.Data.AbsoluteUri}");
                    // ProcessingUrls records every address in flight, both the requested one and
                    // the final one after redirects. Entries are removed when reading ends or the
                    // open fails.
                    ProcessingUrls.TryAdd(args.Data.AbsoluteUri, null);
                };
                if (File.Exists(tempFile))
                {
                    // The range starts at the last stored byte, so a 1000-byte partial file asks
                    // for bytes from 999 onward.
                    webClient.RangeFrom = new FileInfo(tempFile).Length - 1;
                }

                AddToLogs($"Start: Index={index}, Target={targetFilePath}, ExistsSize={webClient.RangeFrom + 1}");
                Task taskOpenReadAsync;
                // Cancelling the run's token cancels the pending web request.
                var cancelationTokenRegistration = _cts.Token.Register(o =>
                {
                    var client = o as WebClient;
                    client?.CancelAsync();
                }, webClient);
                var openReadCompleted = false;
                // One-shot timer that covers only the wait for the response. If OpenReadCompleted
                // has not fired within the client's timeout, the request is cancelled. The later
                // stream read is not covered.
                var timeoutTimer = new System.Timers.Timer { Interval = webClient.Timeout, AutoReset = false, Enabled = true };
                timeoutTimer.Elapsed += (sender, args) =>
                {
                    if (!openReadCompleted)
                    {
                        AddToLogs($"Start: Index={index}, Timeout ({webClient.Timeout}).");
                        webClient.CancelAsync();
                    }
                };

                // The completion source bridges the event-based OpenReadAsync to a task. Its state
                // carries the token source, target path and URL list that the read continuation
                // needs. The continuation runs only when a stream was delivered, so a cancelled or
                // failed open skips it and the Wait below throws.
                var taskSource = new TaskCompletionSource<object>(new
                {
                    CTS = _cts,
                    File = targetFilePath,
                    List = ProcessingUrls
                });
                // get response stream
                taskOpenReadAsync = taskSource.Task.ContinueWith(task =>
                {
                    dynamic state = task.AsyncState;
                    string file = state.File as string;
                    var downloadingFile = $"{file}_";
                    dynamic result = task.Result;
                    AddToLogs($"Start: Index={index}, begin read.");
                    try
                    {
                        try
                        {
                            // Reading proceeds only with a real stream, a run that has not been
                            // cancelled and a target path.
                            if (result.Stream is Stream && state.CTS != null && !state.CTS.IsCancellationRequested && !string.IsNullOrEmpty(file))
                            {
                                bool finished = false;
                                // 1 MB file buffer. OpenOrCreate keeps existing partial content
                                // for the resume.
                                using (FileStream fs = new FileStream(downloadingFile, FileMode.OpenOrCreate, FileAccess.Write, FileShare.Read, 1048576))
                                {
                                    if (fs.Length > 0 && fs.CanSeek)
                                    {
                                        // The write position is moved back one byte so the first
                                        // byte returned by the ranged request, which starts at
                                        // length - 1, overwrites the last stored byte instead of
                                        // duplicating it. A server that ignored the range sends
                                        // the whole file (no Content-Range), which replaces it.
                                        if (string.IsNullOrEmpty(result.Parameters.Client.ResponseHeaders["Content-Range"])) fs.SetLength(0);
                                        else fs.Seek(-1, SeekOrigin.End);
                                    }
                                    var buffer = new byte[1024 * 16];
                                    // Copies 16 KB chunks until the stream returns 0, which alone
                                    // marks the part finished. A read error or cancellation leaves
                                    // finished false, so the partial file stays for a later
                                    // resume.
                                    while (!state.CTS.IsCancellationRequested)
                                    {
                                        try
                                        {
                                            if (result.Stream.CanRead)
                                            {
                                                int length;
                                                try
                                                {
                                                    length = result.Stream.Read(buffer, 0, buffer.Length);
                                                }
                                                catch
                                                {
                                                    break;
                                                }
                                                if (length > 0)
                                                {
                                                    fs.Write(buffer, 0, length);
                                                    // This byte counter is shared with the timer and the
                                                    // completion check, hence the atomic add.
                                                    Interlocked.Add(ref _allGetSize, length);
                                                }
                                                else
                                                {
                                                    finished = true;
                                                    break;
                                                }
                                            }
                                        }
                                        catch { break; }
                                    }
                                }
                                // Only a complete part is renamed to its final name, and the merge
                                // step considers only final names that exist.
                                if (finished)
                                {
                                    try
                                    {
                                        var dir = Path.GetDirectoryName(file);
                                        if (!Directory.Exists(dir))
                                        {
                                            Directory.CreateDirectory(dir);
                                        }
                                        new FileInfo(downloadingFile).MoveToOverwrite(file);
                                    }
                                    catch { }
                                }
                            }
                        }
                        finally
                        {
                            if (result.Stream is Stream)
                            {
                                result.Stream.Dispose();
                            }
                        }
                    }
                    finally
                    {
                        AddToLogs($"Start: Index={index}, end read.");
                        // Releases the client and removes both the response address and the
                        // request address from ProcessingUrls, whether or not reading succeeded.
                        if (result.Parameters != null)
                        {
                            if (result.Parameters.Client is XWebClient)
                            {
                                if (result.Parameters.Client.ResponseUri != null)
                                {
                                    object removedByResponse;
                                    state.List.TryRemove(result.Parameters.Client.ResponseUri.AbsoluteUri, out removedByResponse);
                                }
                                result.Parameters.Client.Dispose();
                            }
                            if (result.Parameters.Url != null)
                            {
                                object removedByUrl;
                                state.List.TryRemove(result.Parameters.Url, out removedByUrl);
                            }
                        }
                    }
                }, CancellationToken.None, TaskContinuationOptions.OnlyOnRanToCompletion, TaskScheduler.Default);

                // Sizes the part from the response headers, then settles the completion source as
                // cancelled, failed, or carrying the response stream.
                webClient.OpenReadCompleted += (sender, args) =>
                {
                    openReadCompleted = true;
                    AddToLogs($"Start: Index={index}, OpenReadCompleted");
                    var webclient = sender as XWebClient;
                    if (webclient != null && webclient.ResponseHeaders != null)
                    {
                        // Content-Range: bytes 828039887-828039887/828039888
                        // 这个地方如果windows启用了多国语言（中文是默认语言）尝试了各种办法之后，
                        // 还是不能顺利地转换字符串数值，只有这样做可以！
                        var lengthHeader = webclient.ResponseHeaders["Content-Range"];
                        // Content-Range is split on '-' and '/', so 'bytes 999-4999/5000' gives
                        // 'bytes 999', '4999' and '5000'. The third piece, the full size of the
                        // part, is added to the run total.
                        if (!string.IsNullOrEmpty(lengthHeader))
                        {
                            var filePartInfo = lengthHeader.Split("-/".ToCharArray(), StringSplitOptions.RemoveEmptyEntries);
                            if (filePartInfo.Length == 3)
                            {
                                var partLength = Convert.ToInt64(filePartInfo[2], CultureInfo.InvariantCulture);
                                AddToLogs($"Start: Index={index}, Length={partLength}");

                                Interlocked.Add(ref _totalSize, partLength);
                            }
                        }
                        else
                        {
                            // Without Content-Range the server sent the whole file, so
                            // Content-Length is the full size of this part, and the partial
                            // file counted at the start is no longer kept.
                            if (webclient.RangeFrom > 0) Interlocked.Add(ref _allExistSize, -webclient.RangeFrom);
                            lengthHeader = webclient.ResponseHeaders["Content-Length"];
                            if (!string.IsNullOrEmpty(lengthHeader))
                            {
                                // 服务器不支持分块下载时，直接将下载整个文件
                                var partLength = Convert.ToInt64(lengthHeader, CultureInfo.InvariantCulture);

                                AddToLogs($"Start: Index={index}, Length={partLength}");

                                Interlocked.Add(ref _totalSize, partLength);
                            }
                        }
                    }

                    if (args.Cancelled || args.Error != null)
                    {
                        // The read continuation, which releases the addresses, runs only on success.
                        object removed;
                        // The canonical form matches the key added before the request was sent.
                        ProcessingUrls.TryRemove(new Uri(url).ForceCanonical().AbsoluteUri, out removed);
                        if (webclient?.ResponseUri != null) ProcessingUrls.TryRemove(webclient.ResponseUri.AbsoluteUri, out removed);
                    }
                    if (args.Cancelled)
                    {
                        AddToLogs($"Start: Index={index}, Cancelled");

                        if (webclient != null)
                        {
                            webclient.Dispose();
                        }
                        taskSource.TrySetCanceled();
                        return;
                    }
                    if (args.Error != null)
                    {
                        AddToLogs($"Start: Index={index}, Exception={args.Error}");

                        if (webclient != null)
                        {
                            webclient.Dispose();
                        }
                        // HTTP 416 means the requested range lies past the end. The partial file
                        // is then promoted to the final name and its length added to the run total
                        // before the error is reported.
                        if (args.Error is WebException && args.Error.Message.Contains("(416)"))
                        {
                            //下载地址失效，文件可能是已下载完成
                            try
                            {
                                var downloadingFile = new FileInfo($"{targetFilePath}_");
                                Interlocked.Add(ref _totalSize, downloadingFile.Length);
                                downloadingFile.MoveToOverwrite(targetFilePath);
                            }
                            catch { }
                        }
                        taskSource.TrySetException(args.Error);
                        return;
                    }
                    // The request's user state, which holds the client and URL, travels with the
                    // stream so the read continuation can clean up both.
                    taskSource.TrySetResult(new
                    {
                        Parameters = args.UserState,
                        Stream = args.Result
                    });

                };
                try
                {
                    // Normalizes the URL and registers it as in flight before opening. A throw
                    // here fails the completion source instead of escaping.
                    var verifyUrl = new Uri(url).ForceCanonical();
                    AddToLogs($"Start: Index={index}, Url={verifyUrl.AbsoluteUri}");

                    ProcessingUrls.TryAdd(verifyUrl.AbsoluteUri, null);
                    webClient.OpenReadAsync(verifyUrl, new
                    {
                        Client = webClient,
                        Url = verifyUrl.AbsoluteUri
                    });
                }
                catch (Exception ex)
                {
                    AddToLogs($"Start: Index={index}, Exception={ex}");
                    taskSource.TrySetException(ex);
                }
                // Waits on this thread until reading ends, so the task completes only when the
                // download really ends. If the open was cancelled or failed, the wait throws and
                // the task faults.
                taskOpenReadAsync.Wait();

                // Returns the final path even if reading stopped early; the merge step checks that
                // the file exists.
                return targetFilePath;
            }, _cts.Token, TaskCreationOptions.None, taskScheduler);
        }

        private Task<string>[] GetDownloadTasksFromUrls(string[] videoUrls, string folder)
        {
            // Starts one task per non-empty URL, indexed by position. A URL that throws during
            // setup is logged and skipped, so the array can be shorter than the input.
            return Enumerable
                .Range(0, videoUrls.Length)
                .Select(index =>
                {
                    try
                    {
                        if (!string.IsNullOrEmpty(videoUrls[index]))
                        {
                            return GetDownloadTaskFromUrl(videoUrls[index], folder, index);
                        }
                    }
                    catch (Exception ex)
                    {
                        AddToLogs($"Start: Exception={ex}");
                    }
                    return null;
                })
                .Where(task => task != null) // Filter invalid value.
                .ToArray();
        }

        /// <summary>
        /// Produces mergeOutFile from the parts: one part is moved, two are merged as video then
        /// audio, and any other count goes straight to the cleanup. The temp folder is then deleted
        /// and Done returned. Only a failed move or merge returns Failed, leaving the folder in
        /// place.
        /// </summary>
        private DownloadStatus MergeDownloadFiles(List<string> fileList, string folder, string mergeOutFile)
        {
            AddToLogs($"Merging: Files={fileList.Count}");

            try
            {
                // A failure to create the output directory is only logged, and the step continues.
                string outDir = Path.GetDirectoryName(mergeOutFile);
                if (!Directory.Exists(outDir))
                {
                    Directory.CreateDirectory(outDir);
                }
            }
            catch (Exception ex)
            {
                log.ErrorFormat(@"Error in check and creating dir: {0}, {1}.", ex.Message, mergeOutFile);
            }

            if (fileList.Count == 1)
            {
                try
                {
                    new FileInfo(fileList[0]).MoveToOverwrite(mergeOutFile);
                }
                catch (Exception ex)
                {
                    log.ErrorFormat(@"Error in move to overite file: {0}, {1}, {2}.", fileList[0], mergeOutFile,
                        ex.Message);
                    Exception = new AggregateException(ex);
                    return DownloadStatus.Failed;
                }
            }
            else if (fileList.Count == 2)
            {
                // Progress is set to 0 before the merge and to 1 after it, so the bar shows the
                // merge as its own pass.
                Progress = 0;
                bool merged = VideoFileHelper.DirectMergeVideoAndAudio(fileList[0], fileList[1], mergeOutFile);
                if (!merged)
                {
                    AddToLogs($"Concat video and audio failed.");
                    return DownloadStatus.Failed;
                }
                Progress = 1;
            }

            try
            {
                if (Directory.Exists(folder))
                {
                    Directory.Delete(folder, true);
                    log.InfoFormat("Folder deleted: {0}.", folder);
                }

            }
            catch (Exception ex)
            {
                log.ErrorFormat(@"Error in del folder: {0}, {1}.", folder, ex.Message);
            }

            AddToLogs($"Merging: end");

            return DownloadStatus.Done;
        }

        /// <summary>
        /// Each timer tick updates PassedTime, Size and, while downloading, Progress. Speed is
        /// recomputed once every Frequency ticks.
        /// </summary>
        protected override void OnTimerSpeedElapsed(object sender, ElapsedEventArgs e)
        {

            lock (speedParameters.SyncRoot)
            {
                // Adds this run's elapsed time to the time from earlier runs held in
                // _passedTimeOld.
                PassedTime = _passedTimeOld.Add(DateTimeOffset.Now - _timeStart);
                if (!string.IsNullOrEmpty(urlVimeo))
                {
                    // Refresh progress.
                    Size = Interlocked.Read(ref _totalSize);
                    if (Size > 0)
                    {
                        if (Status != DownloadStatus.Merging)
                        {
                            var allGetSize = Interlocked.Read(ref _allGetSize);
                            // Progress counts kept and fetched bytes against the total. For
                            // example, 4,000,000 of 5,000,000 gives 0.8.
                            if (Status == DownloadStatus.Downloading)
                            {
                                // There is a tiny chance that allGetSize reach 'Size' but the mergeing process hasn't finished,
                                // so we need to 'EnsureRange'.
                                Progress = Math.Min((allGetSize + _allExistSize) / Convert.ToDouble(Size), 0.999);
                            }

                            if (speedParameters.SequenceNumber <= 0)
                            {
                                // When the stored sample time matches the current time the
                                // interval would be near zero, so speed falls back to the average
                                // over the whole run. Otherwise it is the byte gain over the
                                // interval: 2,000,000 bytes at 4000 ms and then 3,000,000 at 6000
                                // ms give 500,000 bytes per second. The gain is clamped at 0,
                                // because counters reset on restart can drop below the stored
                                // sample.
                                Speed = speedParameters.Milliseconds.ApproxEquals(PassedTime.TotalMilliseconds) ?
                                    Convert.ToInt64(allGetSize * 1000 / PassedTime.TotalMilliseconds) :
                                    Convert.ToInt64((allGetSize - speedParameters.GetSize).EnsureRange(0L, long.MaxValue) * 1000 / (PassedTime.TotalMilliseconds - speedParameters.Milliseconds));
                                speedParameters.GetSize = allGetSize;
                            }
                        }
                    }
                    else
                    {
                        if (speedParameters.SequenceNumber <= 0)
                        {
                            // long.MinValue marks the speed as unknown while no total size is
                            // known.
                            Speed = long.MinValue;
                        }
                    }
                }
                else
                {
                    if (speedParameters.SequenceNumber <= 0)
                    {
                        Speed = long.MinValue;
                    }
                }

                // Speed calculation for some frames.
                if (speedParameters.SequenceNumber <= 0)
                {
                    // The counter is reset to Frequency and decremented on every tick, so with
                    // Frequency 4 a new speed is computed every fourth tick, measured against the
                    // time and bytes stored here.
                    speedParameters.SequenceNumber = speedParameters.Frequency;
                    speedParameters.Milliseconds = PassedTime.TotalMilliseconds;
                    speedParameters.Progress = Progress;
                }
                speedParameters.SequenceNumber--;
            }

        }

        /// <summary>
        /// Serializes the download as an element whose text is OutFile. Done is -1 for Failed, 1
        /// for Done and 0 for any other status. Returns null for an empty URL.
        /// </summary>
        protected override XElement SaveToXml()
        {
            if (string.IsNullOrEmpty(urlVimeo))
            {
                return null;
            }
            var done = Status == DownloadStatus.Failed ? "-1"
                : Status == DownloadStatus.Done ? "1" : "0";

            // CreateTime and CompleteTime are written with the current culture's format, and
            // LoadFromXml parses them back the same way.
            return new XElement(XmlElementName, OutFile ?? string.Empty,
                new XAttribute("Done", done),
                new XAttribute("Specify", _specifyPath ? "1" : "0"),
                new XAttribute("FileName", FileName ?? string.Empty),
                new XAttribute("Size", Size.ToString(CultureInfo.InvariantCulture)),
                new XAttribute("Vimeo.Url", urlVimeo ?? string.Empty),
                new XAttribute("Quality", Quality),
                new XAttribute("TempPath", TempPath ?? string.Empty),
                new XAttribute("OutputAsAudio", (OutputAsAudio ? "1" : "0")),
                new XAttribute("Duration", Duration),
                new XAttribute("CreateTime", CreateTime.ToString()),
                new XAttribute("CompleteTime", CompleteTime.ToString()),
                new XAttribute("Source", Source ?? string.Empty),
                new XAttribute("Mode", Mode));
        }

        /// <summary>
        /// Rebuilds a downloader from SaveToXml output without touching the network. A missing URL
        /// or any exception gives null; the exception is logged when s_log is given.
        /// </summary>
        public static VideoDownloaderVimeo LoadFromXml(XElement xElement, ILog s_log)
        {
            try
            {
                var url = xElement.Attribute("Vimeo.Url")?.Value;
                if (string.IsNullOrEmpty(url))
                {
                    return null;
                }
                // Quality was stored by its enum name. It is parsed ignoring case and falls back
                // to High.
                if (!Enum.TryParse(xElement.Attribute("Quality")?.Value, true, out enumVideoQuality quality))
                {
                    quality = enumVideoQuality.High;
                }

                // Numeric fields default to 0, and dates to DateTime.MinValue, when absent or
                // unparsable. Restoring TempPath with the Specify flag lets a later start keep the
                // same part files and resume them.
                return new VideoDownloaderVimeo(url, quality)
                {
                    Status = GetStatusFromXmlStr(xElement.Attribute("Done")?.Value),
                    FileName = xElement.Attribute("FileName")?.Value,
                    Size = long.TryParse(xElement.Attribute("Size")?.Value, NumberStyles.Any, CultureInfo.InvariantCulture, out long size) ? size : 0,
                    OutFile = xElement.Value,
                    TempPath = xElement.Attribute("TempPath")?.Value,
                    _specifyPath = string.Equals("1", xElement.Attribute("Specify")?.Value),
                    _lazyInitialized = true,
                    OutputAsAudio = string.Equals("1", xElement.Attribute("OutputAsAudio")?.Value),
                    Duration = long.TryParse(xElement.Attribute("Duration")?.Value, NumberStyles.Any, CultureInfo.InvariantCulture, out long duration) ? duration : 0,
                    CreateTime = DateTime.TryParse(xElement.Attribute("CreateTime")?.Value, out DateTime createT) ? createT : DateTime.MinValue,
                    CompleteTime = DateTime.TryParse(xElement.Attribute("CompleteTime")?.Value, out DateTime completeT) ? completeT : DateTime.MinValue,
                    Source = xElement.Attribute("Source")?.Value,
                    Mode = int.TryParse(xElement.Attribute("Mode")?.Value, NumberStyles.Any, CultureInfo.InvariantCulture, out int mode) ? mode : 0,
                };
            }
            catch (Exception ex)
            {
                s_log?.Error($"Error load from xml element: {ex.Message}");
            }
            return null;
        }
    }
}
