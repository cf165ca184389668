/*
 * Downloads one video page to a local file in stages: pick formats, fetch them, merge or move the
 * parts, and optionally convert to audio. InterInitialize stores the items chosen by PickItems in
 * items. InterStartNew, after Initialize, runs Download, which reserves the paths, calls Fetch for
 * each item in turn and then merges or moves the parts; ConvertToAudio follows when OutputAsAudio
 * is set. Fetch adds to the shared byte counters _allGetSize, _allExistSize and _totalSize through
 * Interlocked calls, and OnTimerSpeedElapsed reads them on the timer thread to set Progress and
 * Speed. SaveToXml and LoadFromXml carry the paths and picked format ids across restarts, so a
 * resumed task reuses both.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net;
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
    /// Downloads a video by its page address: reads the page's formats (VideoSpider.GetInfo, unless
    /// preset by VideoAnalyzeForm), picks one for the quality, and fetches it over HTTP into the
    /// output folder under the page's title. A pick of a video item plus an audio item is fetched
    /// as two files and merged. Partial files stay in TempPath, so a stopped task resumes.
    /// </summary>
    public class VideoDownloaderActive : VideoDownloader
    {
        private static readonly ILog log = LogManager.GetLogger(typeof(VideoDownloaderActive));

        private readonly string urlActive;
        /// <summary>
        /// Sampling state for OnTimerSpeedElapsed; its SyncRoot also serializes the timer ticks
        /// that read and update it.
        /// </summary>
        private readonly SpeedParameters speedParameters = new SpeedParameters(4);
        /// <summary>
        /// Format items chosen by InterInitialize and read by Download; a single item is fetched as
        /// is, and two parts are merged as video plus audio.
        /// </summary>
        private SpideredBasicVideoInfo[] items;
        /// <summary>Format ids of a preset pick, kept so a restored task picks the same again.</summary>
        private string presetFormats;

        public VideoDownloaderActive(string url, enumVideoQuality quality = enumVideoQuality.High, DwonloaderPresetParams dpParams = null)
            : base(dpParams)
        {
            // An empty address is rejected here; Url, Equals and the saved Active.Url attribute
            // all depend on it.
            if (string.IsNullOrEmpty(url))
                throw new ArgumentNullException(nameof(url));
            urlActive = url;
            Quality = quality;
            Source = UrlHelper.GetHostShort(url);
            AddToLogs(string.Format("Active constructor: {0} @ {1}", Quality, Url));
        }

        public SpideredVideoInfo PresetVideoInfo { get; set; }
        public SpideredVideoQualityInfo PresetVideoQualityInfo { get; set; }

        public override string Url { get { return urlActive; } }

        public override string RealUrl
        {
            get
            {
                // Before InterInitialize has run, or when the first item has no direct address,
                // the page address is returned.
                var first = items?.FirstOrDefault();
                return first == null || string.IsNullOrEmpty(first.VideoUrl) ? urlActive : first.VideoUrl;
            }
        }

        public override enumProtocolType VideoType { get { return enumProtocolType.Common; } }

        /// <summary>
        /// A match needs both objects to be VideoDownloaderActive, the base comparison to hold and
        /// the page addresses to be equal ignoring case, so the same address in other casing counts
        /// as the same task.
        /// </summary>
        public override bool Equals(VideoDownloader other)
        {
            var o = other as VideoDownloaderActive;
            return o != null && base.Equals(other) && string.Equals(urlActive, o.urlActive, StringComparison.OrdinalIgnoreCase);
        }

        /// <summary>
        /// The address is left out of the hash; Equals compares it on top of the base comparison.
        /// </summary>
        public override int GetHashCode()
        {
            return base.GetHashCode();
        }

        protected override InitializeResult InterInitialize()
        {
            AddToLogs("Initialize: reading the page...");
            // A PresetVideoInfo skips reading the page; otherwise VideoSpider.GetInfo reads it
            // with the downloading account information.
            var info = PresetVideoInfo ?? VideoSpider.GetInfo(urlActive, AccountHelper.AuthenticationInfosDownloading, "");
            var picked = PickItems(info);
            // When nothing can be picked, initialization ends as Failed, carrying the page's
            // ErrorMessage if it gave one.
            if (picked == null || picked.Length == 0)
            {
                var reason = string.IsNullOrEmpty(info?.ErrorMessage) ? "No downloadable format found." : info.ErrorMessage;
                AddToLogs("Initialize: Failed, " + reason);
                return new InitializeResult { Status = DownloadStatus.Failed, Exception = new AggregateException(new InvalidDataException(reason)) };
            }
            items = picked;
            // The picked ids are kept joined by '|', so ids v1 and a2 become "v1|a2"; after a
            // restore, PickItems looks these up again.
            presetFormats = string.Join("|", picked.Select(i => i.FormatID));
            var video = VideoItem(picked);
            // The file extension comes from the video item of the pick, or is mp4 when that item
            // has none.
            var ext = string.IsNullOrEmpty(video.ExtensionName) ? "mp4" : video.ExtensionName;
            AddToLogs("Initialize: picked " + string.Join(", ", picked.Select(i => i.FormatID + " " + i.VideoUrl)));
            // Size adds the items' FileSize values, counting negatives as 0; for example, 80 MB
            // and -1 give 80 MB.
            return new InitializeResult
            {
                Status = DownloadStatus.Initialized,
                FileName = GetFileNameFromSuggested(info.Title, ext),
                Size = picked.Sum(i => Math.Max(0, i.FileSize)),
                Source = Source,
            };
        }

        /// <summary>
        /// The preset pick; else the formats of a restored preset pick; else the page's pick for the
        /// quality; else the page's own best plain format.
        /// </summary>
        private SpideredBasicVideoInfo[] PickItems(SpideredVideoInfo info)
        {
            // A preset quality pick wins even when the page could not be read.
            if (PresetVideoQualityInfo?.Items != null && PresetVideoQualityInfo.Items.Length > 0)
                return PresetVideoQualityInfo.Items;
            if (info == null)
                return null;
            // Every saved id must still be among the page's formats; if one is missing, as in
            // "v1|a2" with a2 gone, the quality pick is used instead.
            if (!string.IsNullOrEmpty(presetFormats) && info.Formats != null)
            {
                var presetItems = presetFormats.Split('|').Select(id => info.Formats.FirstOrDefault(f => f.FormatID == id)).ToArray();
                if (presetItems.All(f => f != null))
                    return presetItems;
            }
            // The quality pick is skipped for enumVideoQuality.格式, which leaves only the page's
            // own format.
            if (Quality != enumVideoQuality.格式)
            {
                try
                {
                    // Audio output asks for Quality_Audio; when that gives several items, only the
                    // one AudioItem chooses is kept, so a single file is fetched.
                    var quality = info.GetVideoQualityInfo(OutputAsAudio ? enumVideoQuality.Quality_Audio : Quality);
                    if (quality?.Items != null && quality.Items.Length > 0)
                        return OutputAsAudio && quality.Items.Length > 1 ? new[] { AudioItem(quality.Items) } : quality.Items;
                }
                catch (Exception ex)
                {
                    // A failing quality lookup is logged and falls through to the page's own
                    // address rather than failing initialization.
                    AddToLogs("Initialize: quality pick failed, " + ex.Message);
                }
            }
            // The page itself becomes the one item when it carries a direct VideoUrl; otherwise
            // null makes InterInitialize fail.
            return string.IsNullOrEmpty(info.VideoUrl) ? null : new SpideredBasicVideoInfo[] { info };
        }

        private static bool IsAudioOnly(SpideredBasicVideoInfo item)
        {
            // An item is audio only when it has no frame size but has an audio bitrate (e.g. 0x0
            // at 128), or when its FormatNote contains "audio" in any case; && binds before ||.
            return item.Width <= 0 && item.Height <= 0 && item.AudioBitrate > 0
                || (item.FormatNote ?? string.Empty).IndexOf("audio", StringComparison.OrdinalIgnoreCase) >= 0;
        }

        private static SpideredBasicVideoInfo VideoItem(SpideredBasicVideoInfo[] items)
        {
            // Takes the first item that isn't audio only, else the first item.
            return items.FirstOrDefault(i => !IsAudioOnly(i)) ?? items[0];
        }

        private static SpideredBasicVideoInfo AudioItem(SpideredBasicVideoInfo[] items)
        {
            // Takes the first audio-only item, else the last item.
            return items.FirstOrDefault(IsAudioOnly) ?? items[items.Length - 1];
        }

        protected override void InterStartNew()
        {
            var token = _cts.Token;
            // Counters start at 0 on each run; Fetch adds the bytes already on disk back into
            // _allExistSize and _totalSize.
            _allGetSize = _allExistSize = _totalSize = 0;
            // NotOnFaulted skips the continuation when Initialize throws; a Failed status from
            // initialization stops the timer and writes the logs instead of downloading.
            _taskAfterDownload = Initialize(token).ContinueWith(t =>
            {
                if (Status == DownloadStatus.Failed)
                {
                    _timerSpeed.Stop();
                    WriteDownloadLogs();
                    return;
                }
                var result = Download(token);
                // On cancellation the continuation returns without touching Status, leaving the
                // value the stop set.
                if (token.IsCancellationRequested)
                    return;
                _timerSpeed.Stop();
                // Passed time adds this run's span to the time kept from earlier runs.
                PassedTime = _passedTimeOld + (DateTimeOffset.Now - _timeStart);
                if (result == DownloadStatus.Done)
                {
                    Progress = 1;
                    // Average speed in bytes per second over all runs; for example, 50,000,000
                    // bytes in 25,000 ms gives 2,000,000.
                    if (PassedTime > TimeSpan.Zero && Size > 0)
                        Speed = Convert.ToInt64(Size * 1000d / PassedTime.TotalMilliseconds);
                }
                Status = result;
            }, token, TaskContinuationOptions.NotOnFaulted, TaskScheduler.Default);
        }

        private DownloadStatus Download(CancellationToken token)
        {
            // Paths are chosen once per task under the ExistPaths lock, so concurrent downloads
            // see each other's reserved paths; a restored task with Specify set keeps its TempPath
            // and the parts already in it.
            lock (ExistPaths)
            {
                if (!_specifyPath)
                {
                    OutFile = GetOutputFilePath();
                    ExistPaths.TryAdd(OutFile, null);
                    FileName = Path.GetFileName(OutFile) ?? FileName;
                    // TempPath is a folder in CacheDir named from FileName and checked against
                    // every path reserved so far.
                    TempPath = CacheDir.GetValidPath(FileName, ExistPaths.Keys.ToArray());
                    ExistPaths.TryAdd(TempPath, null);
                    _specifyPath = true;
                }
            }
            Status = DownloadStatus.Downloading;
            AddToLogs("Start: OutFile=" + OutFile);
            try
            {
                Directory.CreateDirectory(TempPath);
                var parts = new List<string>();
                for (int i = 0; i < items.Length; i++)
                {
                    // Parts are named by index with the item's extension (e.g. 000000.mp4 and
                    // 000001.m4a), so a later run finds the same names.
                    var part = Path.Combine(TempPath, string.Format("{0:000000}.{1}", i, string.IsNullOrEmpty(items[i].ExtensionName) ? "temp" : items[i].ExtensionName));
                    // When Fetch returns false, this returns the Status set by a stop if
                    // cancelled, otherwise Failed; later parts are not fetched.
                    if (!Fetch(items[i], part, token))
                        return token.IsCancellationRequested ? Status : DownloadStatus.Failed;
                    parts.Add(part);
                }

                Status = DownloadStatus.Merging;
                // For audio output, the fetched media first goes to a .tmp file in the output
                // folder, which ConvertToAudio then turns into OutFile.
                var target = OutputAsAudio ? Path.Combine(AppSettings.DownloadOutputDir, string.Format("{0}.tmp.{1}", FileTitle, FileExt)) : OutFile;
                if (parts.Count == 2)
                {
                    // With two parts, the part at VideoItem's index is the video and the other is
                    // the audio, whatever order they were fetched in.
                    var videoPart = parts[Array.IndexOf(items, VideoItem(items))];
                    var audioPart = parts.First(p => p != videoPart);
                    AddToLogs(string.Format("Merging: {0} + {1} -> {2}", videoPart, audioPart, target));
                    var task = new ConvertTask { in_file = videoPart, out_file = target, external_audioinfo = new ExternalAudioInfo { audio_path = audioPart } };
                    CommonClass.CheckInputMedia(task);
                    if (!VideoFileHelper.ConcatVideoAndAudio(task))
                    {
                        AddToLogs("Merging: failed.");
                        return DownloadStatus.Failed;
                    }
                }
                else
                {
                    // Otherwise the first part becomes the target through MoveToOverwrite.
                    new FileInfo(parts[0]).MoveToOverwrite(target);
                }
                // The temp folder and its parts are removed only after the target exists, so a
                // failure before this point leaves the parts to resume from.
                Directory.Delete(TempPath, true);

                if (OutputAsAudio)
                    return ConvertToAudio(target);
                // Size is reset to the real file length, which can differ from the sum of the
                // items' FileSize.
                Size = new FileInfo(OutFile).Length;
                SetCompleteTimeAndDuration();
                AddToLogs("Ending: all done.");
                return DownloadStatus.Done;
            }
            catch (Exception ex)
            {
                // An exception caused by a stop, such as an aborted request, keeps the stop's
                // status instead of Failed.
                if (token.IsCancellationRequested)
                    return Status;
                AddToLogs("Start: Failed, Exception=" + ex);
                Exception = new AggregateException(ex);
                return DownloadStatus.Failed;
            }
        }

        private DownloadStatus ConvertToAudio(string mediaFile)
        {
            Status = DownloadStatus.Converting;
            Progress = 0;
            // The audio extension comes from the settings in lowercase, or is mp3 when unset.
            var ext = string.IsNullOrEmpty(AppSettings.DownloadAudioFormat) ? "mp3" : AppSettings.DownloadAudioFormat.ToLower();
            lock (ExistPaths)
            {
                object o;
                // OutFile's reservation is swapped for a name with the audio extension, so
                // clip.mp4 becomes clip.mp3 or a free variant of it.
                ExistPaths.TryRemove(OutFile, out o);
                OutFile = AppSettings.DownloadOutputDir.GetValidPath(Path.ChangeExtension(FileName, ext), ExistPaths.Keys.ToArray());
                ExistPaths.TryAdd(OutFile, null);
                FileName = Path.GetFileName(OutFile);
            }
            AddToLogs(string.Format("Converting: {0} -> {1}", mediaFile, OutFile));
            bool finished;
            // videoConverter is passed by ref, which lets InterStop reach the running converter
            // and stop it.
            if (!VideoFileHelper.ConvertVideoToAudio(mediaFile, OutFile, ref videoConverter, out finished, OnConvertingFinished, OnConvertingError, OnConvertingProgress))
            {
                AddToLogs("Converting: failed.");
                return DownloadStatus.Failed;
            }
            if (finished)
            {
                Size = new FileInfo(OutFile).Length;
                SetCompleteTimeAndDuration();
                return DownloadStatus.Done;
            }
            // The converter has run and called back OnConvertingFinished or OnConvertingError.
            return Status == DownloadStatus.Done ? DownloadStatus.Done : DownloadStatus.Failed;
        }

        /// <summary>
        /// Fetches one item into <paramref name="file"/>, going on from a partial "file_" of an
        /// earlier run. False when stopped or failed.
        /// </summary>
        private bool Fetch(SpideredBasicVideoInfo item, string file, CancellationToken token)
        {
            // A whole part from an earlier run is counted as bytes already held and is not fetched
            // again.
            if (File.Exists(file))
            {
                Interlocked.Add(ref _allExistSize, new FileInfo(file).Length);
                Interlocked.Add(ref _totalSize, new FileInfo(file).Length);
                return true;
            }
            // Bytes go to a "_" file first and only a complete fetch renames it to the part name,
            // so a file under the part name is a finished part.
            var partial = file + "_";
            long partialLength = File.Exists(partial) ? new FileInfo(partial).Length : 0;
            var request = (HttpWebRequest)WebRequest.Create(item.VideoUrl);
            // A 30 s timeout applies to connecting and to each read.
            request.Timeout = request.ReadWriteTimeout = 30000;
            if (!string.IsNullOrEmpty(item.HttpHeaderUserAgent)) request.UserAgent = item.HttpHeaderUserAgent;
            if (!string.IsNullOrEmpty(item.HttpHeaderReferer)) request.Referer = item.HttpHeaderReferer;
            if (!string.IsNullOrEmpty(item.HttpHeaderCookie)) request.Headers[HttpRequestHeader.Cookie] = item.HttpHeaderCookie;
            // A partial of, say, 30 MB asks the server for the bytes from 30 MB onward.
            if (partialLength > 0) request.AddRange(partialLength);
            // The address is listed in ProcessingUrls while it is being fetched and removed again
            // in finally.
            ProcessingUrls.TryAdd(item.VideoUrl, null);
            // Cancelling aborts the request, which breaks a blocked GetResponse or Read so the
            // loop ends promptly.
            using (token.Register(request.Abort))
            {
                try
                {
                    HttpWebResponse response;
                    try
                    {
                        response = (HttpWebResponse)request.GetResponse();
                    }
                    catch (WebException ex) when (partialLength > 0 && (ex.Response as HttpWebResponse)?.StatusCode == HttpStatusCode.RequestedRangeNotSatisfiable)
                    {
                        // The partial file is already whole.
                        Interlocked.Add(ref _allExistSize, partialLength);
                        Interlocked.Add(ref _totalSize, partialLength);
                        // A 416 reply to a range request means the server has nothing past the
                        // partial, so the partial is renamed to the part name.
                        new FileInfo(partial).MoveToOverwrite(file);
                        return true;
                    }
                    using (response)
                    {
                        // A reply other than 206 carries the whole body, so the partial is
                        // rewritten from the start (FileMode.Create) and its old bytes are not
                        // counted.
                        if (response.StatusCode != HttpStatusCode.PartialContent)
                            partialLength = 0;
                        long length = response.ContentLength;
                        Interlocked.Add(ref _allExistSize, partialLength);
                        // The total grows by the bytes held plus those to come, e.g. 30 MB held
                        // and 70 MB sent gives 100 MB; an unknown length (-1) adds nothing.
                        Interlocked.Add(ref _totalSize, length >= 0 ? partialLength + length : 0);
                        AddToLogs(string.Format("Start: {0}, have {1}, length {2}", item.VideoUrl, partialLength, length));
                        long got = 0;
                        using (var input = response.GetResponseStream())
                        using (var output = new FileStream(partial, partialLength > 0 ? FileMode.Append : FileMode.Create, FileAccess.Write, FileShare.Read))
                        {
                            var buffer = new byte[65536];
                            int read;
                            while ((read = input.Read(buffer, 0, buffer.Length)) > 0)
                            {
                                output.Write(buffer, 0, read);
                                got += read;
                                Interlocked.Add(ref _allGetSize, read);
                                // The check follows each write, so a stop keeps everything read so
                                // far in the partial.
                                token.ThrowIfCancellationRequested();
                            }
                        }
                        // A body shorter than ContentLength is an error, and the partial is kept
                        // to resume from; with an unknown length, whatever arrived is accepted.
                        if (length >= 0 && got < length)
                            throw new IOException(string.Format("Connection closed after {0} of {1} bytes.", got, length));
                    }
                    new FileInfo(partial).MoveToOverwrite(file);
                    return true;
                }
                catch (Exception) when (token.IsCancellationRequested)
                {
                    // Only exceptions raised while stopping give false; any others reach the
                    // handler in Download and fail the task.
                    return false;
                }
                finally
                {
                    object o;
                    ProcessingUrls.TryRemove(item.VideoUrl, out o);
                }
            }
        }

        protected override void InterStop(bool canRestart)
        {
            // The conversion takes no cancellation token, so a running conversion is stopped
            // directly.
            if (Status == DownloadStatus.Converting && videoConverter != null)
            {
                videoConverter.StopConvert();
                Status = DownloadStatus.Stopped;
            }
            if (_taskAfterDownload != null)
            {
                try
                {
                    // Waits up to 10 s for the download task to end; exceptions from a cancelled
                    // or faulted task are ignored.
                    _taskAfterDownload.Wait(10000);
                }
                catch { }
            }
        }

        protected override void OnTimerSpeedElapsed(object sender, ElapsedEventArgs e)
        {
            // Tick bodies are serialized on SyncRoot because System.Timers ticks can overlap.
            lock (speedParameters.SyncRoot)
            {
                PassedTime = _passedTimeOld + (DateTimeOffset.Now - _timeStart);
                var total = Interlocked.Read(ref _totalSize);
                var got = Interlocked.Read(ref _allGetSize);
                if (total > 0 && Status == DownloadStatus.Downloading)
                {
                    // Size only grows here, so a total that is only partly known doesn't lower a
                    // larger size.
                    Size = Math.Max(Size, total);
                    // Progress counts fetched plus already held bytes and is capped at 0.999 until
                    // Done sets 1; for example, 40 MB got plus 10 MB held of 100 MB gives 0.5.
                    Progress = Math.Min((got + Interlocked.Read(ref _allExistSize)) / (double)total, 0.999);
                }
                // Speed is recomputed only when the countdown reaches 0, and the countdown is then
                // reset to Frequency; with a Frequency of 4, that is every fourth tick.
                if (speedParameters.SequenceNumber <= 0)
                {
                    var ms = PassedTime.TotalMilliseconds;
                    if (Status != DownloadStatus.Downloading || ms <= 0)
                        Speed = long.MinValue;
                    else
                        Speed = speedParameters.Milliseconds.ApproxEquals(0) || speedParameters.Milliseconds >= ms
                            ? Convert.ToInt64(got * 1000 / Math.Max(1, ms - _passedTimeOld.TotalMilliseconds))
                            : Convert.ToInt64((got - speedParameters.GetSize).EnsureRange(0L, long.MaxValue) * 1000 / (ms - speedParameters.Milliseconds));
                    speedParameters.SequenceNumber = speedParameters.Frequency;
                    speedParameters.Milliseconds = ms;
                    speedParameters.GetSize = got;
                }
                speedParameters.SequenceNumber--;
            }
        }

        protected override XElement SaveToXml()
        {
            // Done is "-1" for Failed, "1" for Done and "0" for any other status;
            // GetStatusFromXmlStr reads it back.
            string done = Status == DownloadStatus.Failed ? "-1" : Status == DownloadStatus.Done ? "1" : "0";
            // OutFile is the element's text; numbers and times use the invariant culture, so
            // LoadFromXml parses them on any locale.
            return new XElement(XmlElementName, OutFile ?? string.Empty,
                new XAttribute("Done", done),
                new XAttribute("Specify", _specifyPath ? "1" : "0"),
                new XAttribute("FileName", FileName ?? string.Empty),
                new XAttribute("Size", Size.ToString(CultureInfo.InvariantCulture)),
                new XAttribute("Progress", Progress.ToString(CultureInfo.InvariantCulture)),
                new XAttribute("PassedTime", PassedTime.ToString("c", CultureInfo.InvariantCulture)),
                new XAttribute("Active.Url", urlActive),
                new XAttribute("Active.Formats", presetFormats ?? string.Empty),
                new XAttribute("Quality", Quality),
                new XAttribute("TempPath", TempPath ?? string.Empty),
                new XAttribute("OutputAsAudio", OutputAsAudio ? "1" : "0"),
                new XAttribute("Duration", Duration),
                new XAttribute("CreateTime", CreateTime.ToString(CultureInfo.InvariantCulture)),
                new XAttribute("CompleteTime", CompleteTime.ToString(CultureInfo.InvariantCulture)),
                new XAttribute("Source", Source ?? string.Empty),
                new XAttribute("Mode", Mode));
        }

        public static VideoDownloaderActive LoadFromXml(XElement xElement, ILog s_log)
        {
            // A task without Active.Url can't be rebuilt and gives null.
            var url = xElement.Attribute("Active.Url")?.Value;
            if (string.IsNullOrEmpty(url))
                return null;
            try
            {
                enumVideoQuality quality;
                // A missing or unknown Quality falls back to High.
                if (!Enum.TryParse(xElement.Attribute("Quality")?.Value, true, out quality))
                    quality = enumVideoQuality.High;
                // Values are restored through the initializer after the constructor runs; an
                // unparsable number or time falls back to 0, TimeSpan.Zero or DateTime.MinValue.
                return new VideoDownloaderActive(url, quality)
                {
                    Status = GetStatusFromXmlStr(xElement.Attribute("Done")?.Value),
                    FileName = xElement.Attribute("FileName")?.Value,
                    Size = long.TryParse(xElement.Attribute("Size")?.Value, NumberStyles.Any, CultureInfo.InvariantCulture, out var size) ? size : 0,
                    Progress = double.TryParse(xElement.Attribute("Progress")?.Value, NumberStyles.Any, CultureInfo.InvariantCulture, out var progress) ? progress : 0,
                    PassedTime = TimeSpan.TryParse(xElement.Attribute("PassedTime")?.Value, CultureInfo.InvariantCulture, out var passed) ? passed : TimeSpan.Zero,
                    presetFormats = xElement.Attribute("Active.Formats")?.Value,
                    OutFile = xElement.Value,
                    TempPath = xElement.Attribute("TempPath")?.Value,
                    _specifyPath = xElement.Attribute("Specify")?.Value == "1",
                    _lazyInitialized = true,
                    OutputAsAudio = xElement.Attribute("OutputAsAudio")?.Value == "1",
                    Duration = long.TryParse(xElement.Attribute("Duration")?.Value, NumberStyles.Any, CultureInfo.InvariantCulture, out var duration) ? duration : 0,
                    CreateTime = DateTime.TryParse(xElement.Attribute("CreateTime")?.Value, CultureInfo.InvariantCulture, DateTimeStyles.None, out var created) ? created : DateTime.MinValue,
                    CompleteTime = DateTime.TryParse(xElement.Attribute("CompleteTime")?.Value, CultureInfo.InvariantCulture, DateTimeStyles.None, out var completed) ? completed : DateTime.MinValue,
                    Source = xElement.Attribute("Source")?.Value,
                    Mode = int.TryParse(xElement.Attribute("Mode")?.Value, NumberStyles.Any, CultureInfo.InvariantCulture, out var mode) ? mode : 0,
                };
            }
            catch (Exception ex)
            {
                // Any other failure is logged to the caller's log, if one is given, and null skips
                // the element.
                s_log?.Error("Error load from xml element: " + ex.Message);
                return null;
            }
        }
    }
}
