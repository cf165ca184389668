/*
 * Downloads a web page's video as HLS streams and turns them into one output file. InterInitialize
 * fetches the page and locates a manifest.m3u8 URL after the playerData marker. From that manifest
 * it picks a video variant by quality, plus an audio rendition if there is one. Download starts
 * one HLS download per stream and polls until UpdateDownloadStatus has marked each started stream
 * done; as each stream ends, its reported part files are joined into one .ts file in TempPath.
 * MergeAndConvertFiles then moves or muxes those files into OutFile, and converts to audio when
 * OutputAsAudio is set. InterStartNew runs these three steps as chained tasks, and
 * SaveToXml/LoadFromXml persist the task between sessions.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using System.Threading.Tasks;
using System.Timers;
using System.Xml.Linq;
using Zenvitor.Infrastructure.Extension;
using Zenvitor.Net.Video;
using LibDownload;
using log4net;

namespace Zenvitor.VideoDownloadCapture.Download
{
    public class VideoDownloaderTed : VideoDownloader, ILibDownloader
    {
        /// <summary>
        /// Marker searched for in the page source; only the text after its first occurrence is
        /// scanned for the manifest URL.
        /// </summary>
        private readonly string clipDetailsSeeker = "\"playerData\":";

        private ILog log = LogManager.GetLogger(typeof(VideoDownloaderTed));

        /// <summary>
        /// Environment.TickCount of the last applied progress update; 0 means none yet, so the
        /// first report always passes the 400 ms throttle in UpdateDownloadStatus.
        /// </summary>
        private int lastTedUpdate = 0;
        /// <summary>
        /// Built in InterInitialize; its RealUrl decides which stream a status callback belongs to,
        /// and its OutFile becomes a full path under TempPath in Download.
        /// </summary>
        private VideoDownloadInformation videoTed;
        /// <summary>
        /// Stays null when the manifest lists no TYPE=AUDIO rendition, and then no audio stream is
        /// started.
        /// </summary>
        private VideoDownloadInformation audioTed;
        private VideoDownloadStatus.DownloadStatus lastReportStatus = VideoDownloadStatus.DownloadStatus.Unknown;

        // The files downloaded only by current download.
        private readonly List<string> videoFilesOfM3U8 = new List<string>();
        /// <summary>
        /// Part files of the audio stream; any status whose Url does not match the video stream's
        /// RealUrl is collected here.
        /// </summary>
        private readonly List<string> audioFilesOfM3U8 = new List<string>();
        /// <summary>
        /// Both flags start true so that a stream that is never started does not hold the wait loop
        /// in Download; each is set false only when its stream starts.
        /// </summary>
        private bool videoDone = true;
        private bool audioDone = true;
        /// <summary>
        /// Joined .ts file per finished stream, with the video's kept at index 0;
        /// MergeDownloadFiles relies on that order when it muxes two entries.
        /// </summary>
        private List<string> hlsFinishedFiles = new List<string>();

        /// <summary>
        /// Chooses the variant width in GetVideoM3u8Url and is written to and read back from XML.
        /// </summary>
        private readonly Zenvitor.Net.Video.enumVideoQuality quality;

        /// <summary>
        /// Both RealUrl and Url give the page URL, not one of the resolved stream URLs.
        /// </summary>
        public override string RealUrl
        {
            get
            {
                return urlTed;
            }
        }

        public override string Url
        {
            get
            {
                return urlTed;
            }
        }

        public override enumProtocolType VideoType
        {
            get
            {
                return enumProtocolType.Hls;
            }
        }

        // 速度修正参数
        private VideoDownloader.SpeedParameters _speedParameters = new VideoDownloader.SpeedParameters(4);

        /// <summary>
        /// Page URL; when it is empty, InterStartNew does nothing and SaveToXml writes no element.
        /// </summary>
        private string urlTed = "";

        /// <summary>
        /// Only stores the URL and quality and sets Mode and Source; no network access happens
        /// until InterInitialize.
        /// </summary>
        public VideoDownloaderTed(string url, enumVideoQuality quality = enumVideoQuality.FHD, DwonloaderPresetParams dpParams = null)
            : base(dpParams)
        {
            urlTed = url;
            this.quality = quality;

            Mode = 1;
            Source = UrlHelper.GetHostShort(url);

            AddToLogs(string.Format("Ted constructor: {0} @ {1} -> {2}",
                VideoType, Url, FileName));
        }

        /// <summary>
        /// Two downloaders are equal only if both are this type, pass the base comparison and have
        /// the same page URL (ordinal, case-sensitive).
        /// </summary>
        public override bool Equals(VideoDownloader other)
        {
            var p = other as VideoDownloaderTed;
            if (p == null)
            {
                return false;
            }
            return base.Equals(other) && object.Equals(this.urlTed, p.urlTed);
        }

        public override int GetHashCode()
        {
            return ((int)Quality * 397) ^ (urlTed != null ? urlTed.GetHashCode() : 0);
        }

        /// <summary>
        /// Case-insensitive match against the page URL or either stream URL. Before initialization,
        /// only the page URL can match because both stream objects are still null.
        /// </summary>
        public bool IsMyUrl(string url)
        {
            if (String.IsNullOrEmpty(url))
            {
                return false;
            }

            if (string.Compare(url, urlTed, StringComparison.OrdinalIgnoreCase) == 0)
            {
                return true;
            }

            if (string.Compare(url, videoTed?.RealUrl, StringComparison.OrdinalIgnoreCase) == 0)
            {
                return true;
            }

            if (string.Compare(url, audioTed?.RealUrl, StringComparison.OrdinalIgnoreCase) == 0)
            {
                return true;
            }

            return false;
        }

        /// <summary>
        /// A status whose Url differs from the video stream URL counts as audio; this also holds
        /// while videoTed is null.
        /// </summary>
        private bool IsVideoStatus(VideoDownloadStatus status)
        {
            return string.Compare(status.Url, videoTed?.RealUrl, StringComparison.OrdinalIgnoreCase) == 0;
        }

        /// <summary>
        /// Callback for both HLS streams. It routes each report to that stream's part list,
        /// throttles progress updates, and on an ending status joins the stream's parts and marks
        /// the stream done.
        /// </summary>
        public void UpdateDownloadStatus(VideoDownloadStatus status)
        {
            bool isVideoStatus = IsVideoStatus(status);
            var filesOfM3u8 = isVideoStatus ? videoFilesOfM3U8 : audioFilesOfM3U8;

            Action update = () =>
            {
                // Throttle: a report with the same status that arrives 250 ms after the last
                // applied one is skipped, but one at 400 ms or later is applied; a change of
                // status is always applied.
                if (lastReportStatus != status.Status || lastTedUpdate == 0 || Environment.TickCount - lastTedUpdate >= 400)
                {
                    lastReportStatus = status.Status;
                    lastTedUpdate = Environment.TickCount;

                    // Only the video stream drives Size and Progress, unless output is audio-only,
                    // so the two streams do not overwrite each other's figures. Size arrives in
                    // MB: 2.5 becomes 2621440 bytes.
                    if (isVideoStatus || this.OutputAsAudio)
                    {
                        Size = status.Size > 0 ? Convert.ToInt64(status.Size * 1024 * 1024) : Size;

                        // NaN, infinite or non-positive progress keeps the last value, so Progress
                        // never moves back to 0 from a bad report.
                        if (!double.IsNaN(status.Progress) && !double.IsInfinity(status.Progress) && status.Progress > 0)
                        {
                            Progress = status.Progress;
                        }
                    }
                }
            };

            bool endDownload = false;
            switch (status.Status)
            {
                case VideoDownloadStatus.DownloadStatus.Downloading:
                    update();
                    if (!string.IsNullOrWhiteSpace(status.OutFile))
                    {
                        // OutFile can carry several part paths joined by '?'; each path is added
                        // once, in the order it was first reported, and that order is the
                        // concatenation order.
                        status.OutFile.Split("?".ToCharArray(), StringSplitOptions.RemoveEmptyEntries)
                            .ForEach(s =>
                            {
                                if(!filesOfM3u8.Contains(s)) filesOfM3u8.Add(s);
                            });
                    }

                    break;
                // A stopping stream still has its parts so far joined. Status is set to
                // Downloading first, so the later merge step is not blocked by a Failed/None
                // check.
                case VideoDownloadStatus.DownloadStatus.Stopping:
                    Status = DownloadStatus.Downloading;
                    update();
                    AddToLogs(string.Format("End Ted. Status={0}", status.Status));
                    endDownload = true;
                    break;
                case VideoDownloadStatus.DownloadStatus.Done:
                case VideoDownloadStatus.DownloadStatus.Fail:
                    AddToLogs(string.Format("End Ted. Status={0}", status.Status));
                    endDownload = true;
                    break;
                // An unknown report resets Status to None and does not end the stream, so Download
                // keeps waiting.
                case VideoDownloadStatus.DownloadStatus.Unknown:
                default:
                    Status = DownloadStatus.None;
                    break;
            }

            if (endDownload)
            {
                try
                {
                    // The joined file is added only when some part files exist, the video's ahead
                    // of the audio's whichever stream ends first. If neither stream produced one,
                    // hlsFinishedFiles stays empty.
                    var fileName = HandleHlsFinish(filesOfM3u8, isVideoStatus);
                    if(!string.IsNullOrEmpty(fileName)) hlsFinishedFiles.Insert(isVideoStatus ? 0 : hlsFinishedFiles.Count, fileName);
                }
                catch (Exception ex)
                {
                    log.Error($"Error in handle hls finish: {ex.Message}");
                    Exception = new AggregateException(ex);
                    Status = DownloadStatus.Failed;
                }
                finally
                {
                    // The done flag is set after an exception too, so Download() stops waiting.
                    if (isVideoStatus)
                    {
                        videoDone = true;
                    }
                    else
                    {
                        audioDone = true;
                    }
                }
            }
        }

        /// <summary>
        /// Joins one stream's part files into a .ts file and returns its path. It returns "" when
        /// none of the parts exist on disk. It still returns the path when the move or
        /// concatenation fails, but in that case it also sets Status to Failed.
        /// </summary>
        private string HandleHlsFinish(List<string> filesOfM3u8, bool isVideo)
        {
            // The speed timer is stopped by the stream that drives Progress, since speed derives
            // from that stream's figures.
            if(isVideo || OutputAsAudio) _timerSpeed.Stop();

            if (filesOfM3u8.Count(File.Exists) <= 0)
            {
                return "";
            }

            // OutFile here ends in .m3u8, e.g. "<TempPath>/talk.video.m3u8", so the check below
            // always picks a fresh .ts path for the joined file.
            var fileName = isVideo ? videoTed.OutFile : audioTed.OutFile;

            var fileTitle = Path.GetFileName(fileName);
            var status = DownloadStatus.None;
            
            var fileList = filesOfM3u8.Where(File.Exists).ToArray();
            if (!string.Equals((Path.GetExtension(fileName) ?? string.Empty).TrimStart('.'), "ts", StringComparison.OrdinalIgnoreCase))
            {
                var extNew = ".ts";
                // The .ts path is built from the existing paths and registered under the
                // ExistPaths lock, so choosing it and reserving it happen as one step.
                lock (ExistPaths)
                {
                    fileName = PathExt.GetValidPath(TempPath, fileTitle, extNew, ExistPaths.Keys.ToArray());
                    ExistPaths.TryAdd(fileName, null);
                }
            }
            AddToLogs($@"Ending HLS {(isVideo?"V":"A")}: {fileList.Length} -> {fileName}");

            // A single part is just moved into place; two or more are concatenated in list order,
            // with progress forwarded only for the stream that drives Progress.
            if (fileList.Length == 1)
            {
                try
                {
                    new FileInfo(fileList[0]).MoveToOverwrite(fileName);
                }
                catch (Exception ex)
                {
                    log.Error($"Moving file error: {ex.Message}");
                    Exception = new AggregateException(ex);
                    status = DownloadStatus.Failed;
                }
            }
            else if (fileList.Length >= 2)
            {
                VideoFileHelper.ConcatVideosProgressCallback callback = progress =>
                {
                    if (isVideo || this.OutputAsAudio) Progress = progress;
                };
                if (!VideoFileHelper.ConcatVideos(fileName, fileList, "", callback))
                {
                    status = DownloadStatus.Failed;
                }
            }
            else
            {
                status = DownloadStatus.Failed;
            }

            // Status is written only on failure; a successful join leaves the current status
            // untouched.
            if (status == DownloadStatus.Failed) Status = status;

            return fileName;
        }

        /// <summary>
        /// Produces the final file from the joined per-stream files and removes the temp folder. It
        /// returns Done or Failed and sets Exception only when the move throws.
        /// </summary>
        private DownloadStatus MergeDownloadFiles(List<string> fileList, string tempFolder, string mergeOutFile)
        {
            AddToLogs($"Merging: Files={fileList.Count}");

            try
            {
                var dir = Path.GetDirectoryName(mergeOutFile);
                // A failure to create the directory is only logged; the move or mux that follows
                // then reports the error.
                if (!System.IO.Directory.Exists(dir)) System.IO.Directory.CreateDirectory(dir);
            }
            catch(Exception ex)
            {
                log.ErrorFormat("Error in check and creating dir: {0}, {1}.", ex.Message, mergeOutFile);
            }

            // Two files are treated as the video and audio tracks and muxed. A single file is just
            // moved. No file fails. The temp folder is deleted only after the move or mux succeeds.
            if (fileList.Count == 1)
            {
                try
                {
                    new FileInfo(fileList[0]).MoveToOverwrite(mergeOutFile);
                }
                catch (Exception ex)
                {
                    log.ErrorFormat("Error in move to overite file: {0}, {1}, {2}.", fileList[0], mergeOutFile, ex.Message);
                    Exception = new AggregateException(ex);
                    return DownloadStatus.Failed;
                }
            }
            else if (fileList.Count == 2)
            {
                // The mux gives no progress callback here, so Progress is shown as 0 during the
                // mux and set to 1 once it succeeds.
                Progress = 0;
                bool merged = VideoFileHelper.DirectMergeVideoAndAudio(fileList[0], fileList[1], mergeOutFile);
                if (!merged)
                {
                    AddToLogs("Concat video and audio failed.");
                    return DownloadStatus.Failed;
                }
                Progress = 1;
            }
            else
            {
                return DownloadStatus.Failed;
            }

            try
            {
                // Failing to delete the temp folder is only logged; the merge still counts as
                // Done.
                if (Directory.Exists(tempFolder))
                {
                    Directory.Delete(tempFolder, true);
                    log.InfoFormat("Folder deleted: {0}.", tempFolder);
                }
            }
            catch(Exception ex)
            {
                log.ErrorFormat("Error in del folder: {0}, {1}.", tempFolder, ex.Message);
            }

            AddToLogs("Merging: end");

            return DownloadStatus.Done;
        }

        /// <summary>
        /// Collects video variants from the master playlist. #EXT-X-STREAM-INF lines take their URL
        /// from the following line, and #EXT-X-I-FRAME-STREAM-INF lines take it from their URI
        /// attribute. It then picks one variant by quality and returns its URL, which may be
        /// relative.
        /// </summary>
        private string GetVideoM3u8Url(string[] lines)
        {
            List<VideoM3u8Item> list = new List<VideoM3u8Item>();

            for (int i = 0; i < lines.Length; i++)
            {
                string line = lines[i];
                //#EXT-X-STREAM-INF:PROGRAM-ID=1,BANDWIDTH=246440,RESOLUTION=426x240,VIDEO-RANGE=SDR,FRAME-RATE=25,AUDIO="aac-1_0000000101",CHANNELS="2",SUBTITLES="subs",CLOSED-CAPTIONS="cc"
                if (line.Contains("#EXT-X-STREAM-INF"))
                {
                    var reg = @"RESOLUTION=(\d+)x(\d+)";
                    var m = Regex.Match(line, reg);
                    if (m.Success)
                    {
                        int.TryParse(m.Groups[1].Value, out var width);
                        int.TryParse(m.Groups[2].Value, out var height);
                        // A stream tag on the last line has no following URL line and is dropped.
                        var url = i + 1 < lines.Length ? lines[i + 1] : "";
                        if (width > 0 && height > 0 && !string.IsNullOrEmpty(url))
                        {
                            list.Add(new VideoM3u8Item()
                            {
                                Width = width,
                                Height = height,
                                Url = url
                            });
                        }
                    }
                }

                //#EXT-X-I-FRAME-STREAM-INF:PROGRAM-ID=1,BANDWIDTH=39979,RESOLUTION=426x240,CODECS="avc1.100.40",VIDEO-RANGE=SDR,URI="v3/uc/audio-video/audio_video_index_426x240_2000.m3u8"
                if (line.Contains("#EXT-X-I-FRAME-STREAM-INF"))
                {
                    var reg = @"RESOLUTION=(\d+)x(\d+),.*URI=""([^""]+)""";
                    var m = Regex.Match(line, reg);
                    if (m.Success)
                    {
                        int.TryParse(m.Groups[1].Value, out var width);
                        int.TryParse(m.Groups[2].Value, out var height);
                        var url = m.Groups[3].Value;
                        if (width > 0 && height > 0 && !string.IsNullOrEmpty(url))
                        {
                            list.Add(new VideoM3u8Item()
                            {
                                Width = width,
                                Height = height,
                                Url = url
                            });
                        }
                    }
                }
            }

            // Ascending by width, then by height, so FirstOrDefault below yields the narrowest
            // variant that meets the threshold.
            list.Sort((x, y) =>
            {
                if (x.Width == y.Width)
                {
                    return x.Height.CompareTo(y.Height);
                }
                return x.Width.CompareTo(y.Width);
            });

            VideoM3u8Item item = null;
            // Width thresholds: UHD 2160, HD 1280, SD 640, anything else 1920. With widths 426,
            // 640 and 1280, FHD finds none and falls back to the widest (1280), while SD takes
            // 640.
            switch (quality)
            {
                case enumVideoQuality.UHD:
                    item = list.FirstOrDefault(v => v.Width >= 2160);
                    break;
                case enumVideoQuality.HD:
                    item = list.FirstOrDefault(v => v.Width >= 1280);
                    break;
                case enumVideoQuality.SD:
                    item = list.FirstOrDefault(v => v.Width >= 640);
                    break;
                default:
                    item = list.FirstOrDefault(v => v.Width >= 1920);
                    break;
            }

            if (item == null)
            {
                item = list.LastOrDefault();
            }

            // Returns "" when no usable variant was found; the relative URL is resolved against
            // the manifest URL in InterInitialize.
            return item?.Url ?? "";
        }

        /// <summary>
        /// Keeps the first TYPE=AUDIO line, but a later one marked AUTOSELECT=YES or DEFAULT=YES
        /// replaces it and ends the scan. It returns that line's URI value, or "" if there is none.
        /// </summary>
        private string GetAudioM3u8Url(string[] lines)
        {
            string header = "";
            foreach (var line in lines)
            {
                if (line.Contains("TYPE=AUDIO"))
                {
                    if (string.IsNullOrEmpty(header))
                    {
                        header = line;
                    }
                    else if (line.Contains("AUTOSELECT=YES") || line.Contains("DEFAULT=YES"))
                    {
                        header = line;
                        break;
                    }
                }
            }

            if (!string.IsNullOrEmpty(header))
            {
                //#EXT-X-MEDIA:TYPE=AUDIO,GROUP-ID="aac-1_000000010",LANGUAGE="en",NAME="en", AUTOSELECT=YES, DEFAULT=YES,URI="v3/uc/audio-video/audio_video_index_426x240_1900.m3u8"
                int uriStart = header.IndexOf("URI=\"");
                // 5 is the length of URI=" so the value starts right after the opening quote and
                // ends at the next quote.
                int uriEnd = header.IndexOf("\"", uriStart + 5);
                if (uriStart > 0 && uriEnd > 0)
                {
                    return header.Substring(uriStart + 5, uriEnd - uriStart - 5).Trim();
                }
            }

            return "";
        }

        /// <summary>
        /// Blocks on the page and manifest downloads (.Result) and builds the two stream
        /// descriptions. Every early exit returns Failed, and any exception is wrapped into the
        /// result rather than thrown.
        /// </summary>
        protected override InitializeResult InterInitialize()
        {
            string fileName = string.Empty;
            long size = 0;
            AggregateException exception = null;
            DownloadStatus status = DownloadStatus.Initialized;
            try
            {
                // file name
                var videoName = urlTed.Substring(urlTed.LastIndexOf("/") + 1);
                videoName = FileNameHelper.RemoveErrorChars(videoName);
                if (videoName.Length > 60) videoName = videoName.Substring(0, 60);
                fileName = videoName + ".mp4";

                // stream full url.
                string content = UrlHelper.GetWebpageSourceCodeAsync(urlTed).Result;
                if (string.IsNullOrEmpty(content) || !content.Contains(clipDetailsSeeker))
                {
                    AddToLogs("Initialize: Clip detail seeker not found. Failed.");
                    return new InitializeResult { Status = DownloadStatus.Failed };
                }
                int index = content.IndexOf(clipDetailsSeeker) + clipDetailsSeeker.Length;
                string playerData = content.Substring(index);
                // Unescaping \" lets the URL, which sits inside an escaped JSON string, be cut out
                // by plain index searches.
                playerData = playerData.Replace("\\\"", "\"");
                string streamUrl = "";
                int manifestIndex = playerData.IndexOf("manifest.m3u8");
                if (manifestIndex > 0)
                {
                    int streamStart = playerData.LastIndexOf("https://", manifestIndex);
                    if (streamStart > 0)
                    {
                        streamUrl = playerData.Substring(streamStart, manifestIndex - streamStart + 13).Trim();
                    }
                }

                if (string.IsNullOrEmpty(streamUrl))
                {
                    AddToLogs("Initialize: Stream not found. Failed.");
                    return new InitializeResult { Status = DownloadStatus.Failed };
                }

                string manifest = UrlHelper.GetWebpageSourceCodeAsync(streamUrl).Result;
                if (string.IsNullOrEmpty(manifest))
                {
                    AddToLogs("Initialize: Manifest m3u8 content not found. Failed.");
                    return new InitializeResult { Status = DownloadStatus.Failed };
                }

                // Empty lines are dropped, so "next line" in GetVideoM3u8Url means the next
                // non-empty line.
                var parts = manifest.Split("\n".ToCharArray(), StringSplitOptions.RemoveEmptyEntries);
                var videoM3u8Url = GetVideoM3u8Url(parts);
                var audioM3u8Url = GetAudioM3u8Url(parts);

                // A missing video variant is accepted only for audio-only output.
                if (string.IsNullOrEmpty(videoM3u8Url) && !OutputAsAudio)
                {
                    AddToLogs("Initialize: Video m3u8 url not found. Failed.");
                    return new InitializeResult { Status = DownloadStatus.Failed };
                }

                Uri url = new Uri(new Uri(streamUrl), videoM3u8Url);
                videoTed = new VideoDownloadInformation()
                {
                    RealUrl = url.AbsoluteUri,
                    OutFile = videoName + ".video.m3u8",
                    VideoType = enumProtocolType.Hls
                };

                if (!string.IsNullOrEmpty(audioM3u8Url))
                {
                    Uri audioUrl = new Uri(new Uri(streamUrl), audioM3u8Url);
                    audioTed = new VideoDownloadInformation()
                    {
                        RealUrl = audioUrl.AbsoluteUri,
                        OutFile = videoName + ".audio.m3u8",
                        VideoType = enumProtocolType.Hls
                    };
                }

                if (videoTed == null && audioTed == null)
                {
                    AddToLogs($"Initialize: Video and audio m3u8 url both not found. Failed.");
                    return new InitializeResult { Status = DownloadStatus.Failed };
                }

                // Size stays 0 here; the real size comes later from the status callbacks.
                return new InitializeResult
                {
                    Status = status,
                    FileName = fileName,
                    Size = size,
                    Source = Source,
                    Exception = exception
                };
            }
            catch (Exception ex)
            {
                AddToLogs(string.Format("Initialize: Failed, Exception={0}", ex));

                return new InitializeResult
                {
                    Status = DownloadStatus.Failed,
                    FileName = fileName,
                    Size = size,
                    Source = Source,
                    Exception = new AggregateException(ex)
                };
            }
        }

        /// <summary>
        /// Runs on the continuation thread and blocks it, checking once a second, until every
        /// started stream is done or cancellation is requested.
        /// </summary>
        private void Download()
        {
            Status = DownloadStatus.Downloading;
            // Each run merges the streams it finished itself (a stop has joined the parts so far).
            hlsFinishedFiles.Clear();

            lock (ExistPaths)
            {
                // Output and temp paths are chosen once and reserved in ExistPaths. _specifyPath
                // (also restored from XML) keeps a restart from picking new ones.
                if (!_specifyPath)
                {
                    this.OutFile = GetOutputFilePath();
                    ExistPaths.TryAdd(this.OutFile, null);
                    this.FileName = Path.GetFileName(this.OutFile) ?? this.FileName;

                    this.TempPath = Zenvitor.Infrastructure.Extension.PathExt.GetValidPath(this.CacheDir, this.FileName, ExistPaths.Keys.ToArray());
                    ExistPaths.TryAdd(this.TempPath, null);

                    _specifyPath = true;
                }
            }

            Directory.CreateDirectory(this.TempPath);
            
            _timerSpeed.Start();

            if (videoTed != null)
            {
                AddToLogs("Start: begin Ted video...");
                videoDone = false;

                // On a restart OutFile is already absolute, and Path.Combine then returns it
                // unchanged, so TempPath is not prefixed twice.
                videoTed.OutFile = Path.Combine(TempPath, videoTed.OutFile);

                StartDownload(videoTed);
            }

            if (audioTed != null)
            {
                AddToLogs("Start: begin Ted audio...");
                audioDone = false;

                audioTed.OutFile = Path.Combine(TempPath, audioTed.OutFile);

                StartDownload(audioTed);
            }

            // The flags are set in UpdateDownloadStatus's finally block, so an exception while
            // joining still ends this loop.
            while (!videoDone || !audioDone)
            {
                if (_cts.IsCancellationRequested) break;
                Task.Delay(1000).Wait();
            }
        }

        /// <summary>
        /// Builds the final file from hlsFinishedFiles and returns the status to store. For audio
        /// output it merges into a temp file first and then converts it.
        /// </summary>
        private DownloadStatus MergeAndConvertFiles()
        {
            Status = DownloadStatus.Merging;

            // The joined files are listed video first, then audio.
            var filesDownloaded = this.hlsFinishedFiles;
            string tempFolder = this.TempPath;

            if (!this.OutputAsAudio)
            {
                var mergeStatus = this.MergeDownloadFiles(filesDownloaded, tempFolder, this.OutFile);
                if (mergeStatus != DownloadStatus.Done)
                {
                    return mergeStatus;
                }

                Size = new FileInfo(OutFile).Length;
                SetCompleteTimeAndDuration();

                return DownloadStatus.Done;
            }
            else
            {
                // The audio path merges into "<FileTitle>.tmp.<FileExt>" in the download folder.
                // It then converts into OutFile with the audio extension, so "d/talk.mp4" becomes
                // "d/talk.mp3" when no format is set.
                string mergeOutFile = Path.Combine(AppSettings.DownloadOutputDir, string.Format("{0}.tmp.{1}", FileTitle, FileExt));
                var mergeStatus = this.MergeDownloadFiles(filesDownloaded, tempFolder, mergeOutFile);
                if (mergeStatus != DownloadStatus.Done)
                {
                    return mergeStatus;
                }

                Status = DownloadStatus.Converting;
                try
                {
                    string ext = string.IsNullOrEmpty(AppSettings.DownloadAudioFormat) ? "mp3" : AppSettings.DownloadAudioFormat.ToLower();
                    OutFile = Path.ChangeExtension(OutFile, ext);
                    FileName = Path.ChangeExtension(FileName, ext);

                    AddToLogs(string.Format("Converting: video={0}, audio={1}", mergeOutFile, OutFile));

                    bool notNeedConvert;
                    if (!VideoFileHelper.ConvertVideoToAudio(mergeOutFile, OutFile,
                        ref videoConverter,
                        out notNeedConvert,
                        OnConvertingFinished, OnConvertingError, OnConvertingProgress))
                    {
                        AddToLogs("Converting: failed");
                        return DownloadStatus.Failed;
                    }

                    // When a conversion has to run, completion is reported through the converter
                    // callbacks, which set Status; this method returns the status they set.
                    if (notNeedConvert)
                    {
                        AddToLogs("Converting: finished, no coverting needed.");
                        Size = new FileInfo(OutFile).Length; // Size will be changed.
                        SetCompleteTimeAndDuration();
                        return DownloadStatus.Done;
                    }
                    return Status;
                }
                catch (Exception ex)
                {
                    log.ErrorFormat("Error in convert video to audio, {0}, {1}.", mergeOutFile, ex.Message);
                }
                // Reached only after an exception during conversion, which is logged without
                // setting Exception.
                return DownloadStatus.Failed;
            }
        }

        /// <summary>
        /// Chains initialize, download and merge as tasks. Each continuation is skipped when the
        /// previous task faulted or the token is cancelled, and each checks for Failed before doing
        /// its work.
        /// </summary>
        protected override void InterStartNew()
        {
            if (String.IsNullOrEmpty(urlTed))
            {
                return;
            }

            var taskInitialize = Initialize(_cts.Token);
            taskInitialize.ContinueWith(taskInit =>
            {
                if (Status == DownloadStatus.Failed)
                {
                    log.Error($"Init failed, will not start video downloading.");
                    return;
                }

                Download();

            }, _cts.Token, TaskContinuationOptions.NotOnFaulted, TaskScheduler.Default).ContinueWith(task =>
            {
                if (Status == DownloadStatus.Failed)
                {
                    log.Error($"Init failed, will not start video downloading.");
                    return;
                }

                // Runs after Download has returned, so at this point every started stream has
                // reported its end or the wait was cancelled.
                Status = MergeAndConvertFiles();

            }, _cts.Token, TaskContinuationOptions.NotOnFaulted, TaskScheduler.Default);
        }

        /// <summary>
        /// Pauses both streams while initializing or downloading. During conversion it stops the
        /// converter and marks the task Stopped. It always stops the speed timer and waits for
        /// _taskAfterDownload, ignoring any exception from that wait.
        /// </summary>
        protected override void InterStop(bool canRestart)
        {
            if (Status == DownloadStatus.Initializing || Status == DownloadStatus.Initialized || Status == DownloadStatus.Redirecting || Status == DownloadStatus.Downloading)
            {
                if (videoTed != null)
                {
                    PauseDownload(videoTed);
                }

                if (audioTed != null)
                {
                    PauseDownload(audioTed);
                }
            }
            else if (Status == DownloadStatus.Converting)
            {
                if (this.videoConverter != null)
                    this.videoConverter.StopConvert();

                Status = DownloadStatus.Stopped;
            }

            _timerSpeed.Stop();

            if (_taskAfterDownload != null)
            {
                try
                {
                    _taskAfterDownload.Wait();
                }
                catch
                {
                }
            }
        }

        /// <summary>
        /// Errors from disposing the stream descriptions are swallowed so that the base cleanup
        /// already done stands.
        /// </summary>
        protected override void DisposeDownloadInfo()
        {
            base.DisposeDownloadInfo();

            try
            {
                videoTed.Dispose();
                audioTed?.Dispose();
            }
            catch
            {
            }
        }

        // 计算速度，并带速度修正
        protected override void OnTimerSpeedElapsed(object sender, ElapsedEventArgs e)
        {
            // Runs on each timer tick. PassedTime updates every tick, but Speed is recalculated
            // only when SequenceNumber has counted down to 0, and a snapshot of time, progress and
            // size is then taken for the next interval.
            lock (_speedParameters.SyncRoot)
            {
                PassedTime = _passedTimeOld + (DateTimeOffset.Now - _timeStart);

                if (videoTed != null)
                {
                    if (_speedParameters.SequenceNumber <= 0)
                    {
                        if (Size > 0 && PassedTime > TimeSpan.Zero)
                        {
                            if (double.IsNaN(Progress) || double.IsInfinity(Progress))
                            {
                                Speed = Convert.ToInt64(Size * 1000 / PassedTime.TotalMilliseconds);
                            }
                            else if (Progress > 0)
                            {
                                // Right after a snapshot the interval is about zero, so the
                                // average since start is used instead of dividing by it.
                                if (_speedParameters.Milliseconds.ApproxEquals(PassedTime.TotalMilliseconds))
                                {
                                    Speed = Convert.ToInt64(Progress.EnsureRange(0, 1) * Size * 1000 / PassedTime.TotalMilliseconds);
                                }
                                else
                                {
                                    // Progress * Size，表示目前下載進度下的目前下載大小
                                    // ((((Progress * Size) - _speedParameters.GetSize) * 1000))，表示從上次獲取速度參數時到目前下載的大小
                                    // (Convert.ToDouble(PassedTime.TotalMilliseconds) - _speedParameters.Milliseconds)，表示從上次獲取速度參數時到目前所過的時間
                                    // ...，整個式子表示下载速率
                                    Speed = Convert.ToInt64((Progress - _speedParameters.Progress).EnsureRange(0, 1) * Size * 1000 / (PassedTime.TotalMilliseconds - _speedParameters.Milliseconds));
                                }
                            }
                            else // Progress <= 0
                            {
                                if (_speedParameters.Milliseconds.ApproxEquals(PassedTime.TotalMilliseconds))
                                {
                                    Speed = Convert.ToInt64(Size * 1000 / PassedTime.TotalMilliseconds);
                                }
                                else
                                {
                                    Speed = Convert.ToInt64((Size - _speedParameters.GetSize).EnsureRange(0, long.MaxValue) * 1000 / (PassedTime.TotalMilliseconds - _speedParameters.Milliseconds));
                                }
                            }
                        }
                        else
                        {
                            // long.MinValue marks the speed as unknown while size or elapsed time
                            // is not yet positive.
                            Speed = long.MinValue;
                        }
                    }
                }
                else // videoTed == null
                {
                    if (_speedParameters.SequenceNumber <= 0)
                    {
                        Speed = long.MinValue;
                    }
                }

                if (_speedParameters.SequenceNumber <= 0)
                {
                    _speedParameters.SequenceNumber = _speedParameters.Frequency;
                    _speedParameters.Milliseconds = PassedTime.TotalMilliseconds;
                    _speedParameters.Progress = Progress;
                    _speedParameters.GetSize = Size;
                }

                _speedParameters.SequenceNumber--;
            }
        }

        protected override XElement SaveToXml()
        {
            if (string.IsNullOrEmpty(urlTed))
            {
                return null;
            }

            // Done is stored as "-1" for Failed, "1" for Done and "0" for every other status; the
            // element's text holds OutFile.
            string downStatus = Status == DownloadStatus.Failed
                ? "-1"
                : Status == DownloadStatus.Done ? "1" : "0";

            return new XElement(XmlElementName, OutFile ?? string.Empty,
                new XAttribute("Done", downStatus),
                new XAttribute("Specify", _specifyPath ? "1" : "0"),
                new XAttribute("FileName", FileName ?? string.Empty),
                new XAttribute("Size", this.Size.ToString(CultureInfo.InvariantCulture)),
                new XAttribute("Quality", this.quality),
                new XAttribute("Ted.OutFile", this.OutFile ?? ""),
                new XAttribute("Ted.Url", urlTed ?? string.Empty),
                new XAttribute("TempPath", TempPath ?? string.Empty),
                new XAttribute("OutputAsAudio", OutputAsAudio ? "1" : "0"),
                new XAttribute("Duration", Duration),
                new XAttribute("CreateTime", CreateTime.ToString()),
                new XAttribute("CompleteTime", CompleteTime.ToString()),
                new XAttribute("Source", Source ?? string.Empty),
                new XAttribute("Mode", Mode)
            );
        }

        /// <summary>
        /// Restores a task from SaveToXml's element. It returns null when Ted.Url is missing or
        /// anything throws. Unparsable numbers become 0, dates become DateTime.MinValue and quality
        /// becomes FHD, and _lazyInitialized is set to true.
        /// </summary>
        public static VideoDownloaderTed LoadFromXml(XElement xElement, ILog s_log)
        {
            try
            {
                var tedUrl = xElement.Attribute("Ted.Url")?.Value;
                if (string.IsNullOrEmpty(tedUrl))
                {
                    return null;
                }

                var quality = Enum.TryParse(xElement.Attribute("Quality")?.Value, true, out enumVideoQuality q)
                    ? q
                    : enumVideoQuality.FHD;

                var result = new VideoDownloaderTed(tedUrl, quality, null)
                {
                    Status = GetStatusFromXmlStr(xElement.Attribute("Done")?.Value),
                    FileName = xElement.Attribute("FileName")?.Value,
                    Size = Int64.TryParse(xElement.Attribute("Size")?.Value, NumberStyles.Any, CultureInfo.InvariantCulture, out var number) ? number : 0,
                    OutFile = xElement.Value,
                    TempPath = xElement.Attribute("TempPath")?.Value,
                    _specifyPath = string.Equals("1", xElement.Attribute("Specify")?.Value),
                    _lazyInitialized = true,
                    OutputAsAudio = string.Equals("1", xElement.Attribute("OutputAsAudio")?.Value),
                    Duration = Int64.TryParse(xElement.Attribute("Duration")?.Value, NumberStyles.Any, CultureInfo.InvariantCulture, out number) ? number : 0,
                    CreateTime = DateTime.TryParse(xElement.Attribute("CreateTime")?.Value, out var time) ? time : DateTime.MinValue,
                    CompleteTime = DateTime.TryParse(xElement.Attribute("CompleteTime")?.Value, out time) ? time : DateTime.MinValue,
                    Source = xElement.Attribute("Source")?.Value,
                    Mode = int.TryParse(xElement.Attribute("Mode")?.Value, NumberStyles.Any,
                        CultureInfo.InvariantCulture, out var mode)
                        ? mode
                        : 0
                };

                return result;
            }
            catch (Exception ex)
            {
                s_log?.Error($"Error load from xml element: {ex.Message}");
            }

            return null;
        }

        /// <summary>
        /// One variant found in the master playlist: its resolution and its URL (possibly
        /// relative).
        /// </summary>
        private class VideoM3u8Item
        {
            public int Width { get; set; }
            public int Height { get; set; }
            public string Url { get; set; }
        }
    }
}
