// Stand-in for the maker's passive download engine (LibDownload). A small working downloader:
// plain HTTP(S) replaying the captured request headers, with resume by Range, and HLS (master
// playlist -> the variant of highest bandwidth, media playlist -> segment files beside OutFile).
// Each job runs on its own thread and reports VideoDownloadStatus to every registered
// ILibDownloader whose IsMyUrl(status.Url) is true; status.Url is the job's RealUrl.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;
using log4net;
using Zenvitor.Net.Video;

namespace LibDownload
{
    public static class DownloadEngine
    {
        private const int ReportInterval = 400;
        private const int PauseWait = 10000;
        private static readonly ILog log = LogManager.GetLogger(typeof(DownloadEngine));
        private static readonly List<ILibDownloader> downloaders = new List<ILibDownloader>();
        private static readonly List<Job> jobs = new List<Job>();

        public static void Register(ILibDownloader downloader)
        {
            lock (downloaders)
            {
                if (downloader != null && !downloaders.Contains(downloader)) downloaders.Add(downloader);
            }
        }

        public static void Unregister(ILibDownloader downloader)
        {
            lock (downloaders)
            {
                downloaders.Remove(downloader);
            }
        }

        /// <summary>Starts the job on its own thread and returns at once; a job already running for
        /// an equal information is left as it is.</summary>
        public static void StartDownload(VideoDownloadInformation info)
        {
            if (info == null) throw new ArgumentNullException(nameof(info));
            Job job;
            lock (jobs)
            {
                if (jobs.Any(j => j.Info.Equals(info))) return;
                job = new Job(info);
                job.Thread = new Thread(() => Run(job)) { IsBackground = true, Name = "LibDownload " + info.RealUrl };
                jobs.Add(job);
                job.Thread.Start();
            }
        }

        /// <summary>Stops the running job of this information and, before returning, sends its last
        /// Downloading report (with every segment file so far) and a Stopping report.</summary>
        public static void PauseDownload(VideoDownloadInformation info)
        {
            var job = Halt(info);
            if (job == null) return;
            Report(job, VideoDownloadStatus.DownloadStatus.Downloading);
            Report(job, VideoDownloadStatus.DownloadStatus.Stopping);
        }

        /// <summary>Stops the running job of this information without a report (Dispose).</summary>
        internal static void Cancel(VideoDownloadInformation info)
        {
            Halt(info);
        }

        private static Job Halt(VideoDownloadInformation info)
        {
            Job job;
            lock (jobs)
            {
                job = jobs.FirstOrDefault(j => j.Info.Equals(info));
                if (job == null) return null;
                jobs.Remove(job);
            }
            job.Cancel();
            if (job.Thread != Thread.CurrentThread && !job.Thread.Join(PauseWait))
                log.WarnFormat("Job still running after pause: {0}", info.RealUrl);
            return job;
        }

        private static void Run(Job job)
        {
            bool ok;
            try
            {
                ok = IsHls(job.Info.VideoType) ? RunHls(job) : RunHttp(job);
            }
            catch (Exception ex)
            {
                if (!job.Canceled) log.ErrorFormat("Download failed: {0}, {1}", job.Info.RealUrl, ex.Message);
                ok = false;
            }
            lock (jobs)
            {
                // A paused or disposed job was taken off the list; PauseDownload reports for it.
                if (!jobs.Remove(job)) return;
            }
            if (ok) Report(job, VideoDownloadStatus.DownloadStatus.Downloading);
            Report(job, ok ? VideoDownloadStatus.DownloadStatus.Done : VideoDownloadStatus.DownloadStatus.Fail);
        }

        private static bool IsHls(enumProtocolType type)
        {
            return type == enumProtocolType.M3U8 || type == enumProtocolType.Hls;
        }

        private static bool RunHttp(Job job)
        {
            var path = job.Info.OutFile;
            Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(path)));
            long have = File.Exists(path) ? new FileInfo(path).Length : 0;
            var request = job.CreateRequest(new Uri(job.Info.RealUrl), true);
            if (have > 0) request.AddRange(have);
            HttpWebResponse response;
            try
            {
                response = (HttpWebResponse)request.GetResponse();
            }
            catch (WebException ex) when (have > 0 && (ex.Response as HttpWebResponse)?.StatusCode == (HttpStatusCode)416)
            {
                // The partial file from an earlier run is already whole.
                job.Bytes = job.Total = have;
                return true;
            }
            using (response)
            {
                if (response.StatusCode != HttpStatusCode.PartialContent) have = 0;
                job.Total = response.ContentLength >= 0 ? have + response.ContentLength : -1;
                job.Bytes = have;
                Report(job, VideoDownloadStatus.DownloadStatus.Downloading, false);
                using (var input = response.GetResponseStream())
                using (var output = new FileStream(path, have > 0 ? FileMode.Append : FileMode.Create, FileAccess.Write, FileShare.Read))
                {
                    Copy(job, input, output);
                }
            }
            return !job.Canceled && (job.Total < 0 || job.Bytes >= job.Total);
        }

        private static bool RunHls(Job job)
        {
            var dir = Path.GetDirectoryName(Path.GetFullPath(job.Info.OutFile));
            var title = Path.GetFileNameWithoutExtension(job.Info.OutFile);
            Directory.CreateDirectory(dir);
            var playlist = new Uri(job.Info.RealUrl);
            var seen = new HashSet<string>();
            int idleRounds = 0, masterHops = 0;
            while (!job.Canceled)
            {
                Uri baseUri;
                var lines = job.GetString(playlist, playlist.AbsoluteUri == job.Info.RealUrl, out baseUri)
                    .Split('\n').Select(s => s.Trim()).Where(s => s.Length > 0).ToArray();
                if (lines.Length == 0 || !lines[0].StartsWith("#EXTM3U", StringComparison.Ordinal))
                    throw new InvalidDataException("Not an HLS playlist: " + playlist);

                var variant = BestVariant(lines);
                if (variant != null)
                {
                    if (++masterHops > 3) throw new InvalidDataException("Too many master playlists.");
                    playlist = new Uri(baseUri, variant);
                    continue;
                }

                long sequence = 0;
                double targetDuration = 5;
                bool ended = false, nextIsSegment = false;
                var segments = new List<KeyValuePair<string, Uri>>();
                foreach (var line in lines)
                {
                    if (line.StartsWith("#EXT-X-MEDIA-SEQUENCE:", StringComparison.Ordinal))
                        long.TryParse(line.Substring(22), NumberStyles.Integer, CultureInfo.InvariantCulture, out sequence);
                    else if (line.StartsWith("#EXT-X-TARGETDURATION:", StringComparison.Ordinal))
                        double.TryParse(line.Substring(22), NumberStyles.Float, CultureInfo.InvariantCulture, out targetDuration);
                    else if (line.StartsWith("#EXT-X-ENDLIST", StringComparison.Ordinal))
                        ended = true;
                    else if (line.StartsWith("#EXT-X-MAP:", StringComparison.Ordinal) && AttributeUri(line) != null)
                    {
                        var map = new Uri(baseUri, AttributeUri(line));
                        segments.Add(new KeyValuePair<string, Uri>(title + ".init" + SegmentExt(map), map));
                    }
                    else if (line.StartsWith("#EXTINF", StringComparison.Ordinal))
                        nextIsSegment = true;
                    else if (!line.StartsWith("#", StringComparison.Ordinal) && nextIsSegment)
                    {
                        var uri = new Uri(baseUri, line);
                        var name = string.Format(CultureInfo.InvariantCulture, "{0}.{1:D6}{2}", title, sequence++, SegmentExt(uri));
                        segments.Add(new KeyValuePair<string, Uri>(name, uri));
                        nextIsSegment = false;
                    }
                }

                job.SegmentCount = ended ? segments.Count : 0;
                int added = 0;
                foreach (var segment in segments)
                {
                    if (job.Canceled) return false;
                    if (!seen.Add(segment.Key)) continue;
                    var file = Path.Combine(dir, segment.Key);
                    // A segment file from an earlier run is whole: it is renamed from .part only
                    // when complete.
                    if (!File.Exists(file)) job.Fetch(segment.Value, file);
                    job.AddSegment(file);
                    added++;
                    Report(job, VideoDownloadStatus.DownloadStatus.Downloading, false);
                }
                if (ended) return !job.Canceled;
                // A live playlist is read again each target duration until it stops growing.
                idleRounds = added > 0 ? 0 : idleRounds + 1;
                if (idleRounds >= 3) return job.Segments.Length > 0;
                job.Token.WaitHandle.WaitOne(TimeSpan.FromSeconds(Math.Max(1, targetDuration)));
            }
            return false;
        }

        /// <summary>The URI of the variant of highest bandwidth in a master playlist, or null.</summary>
        private static string BestVariant(string[] lines)
        {
            string best = null;
            long bestBandwidth = -1;
            for (int i = 0; i < lines.Length - 1; i++)
            {
                if (!lines[i].StartsWith("#EXT-X-STREAM-INF", StringComparison.Ordinal) || lines[i + 1].StartsWith("#", StringComparison.Ordinal))
                    continue;
                var m = Regex.Match(lines[i], @"[:,]BANDWIDTH=(\d+)");
                long bandwidth = m.Success ? long.Parse(m.Groups[1].Value, CultureInfo.InvariantCulture) : 0;
                if (bandwidth > bestBandwidth)
                {
                    bestBandwidth = bandwidth;
                    best = lines[i + 1];
                }
            }
            return best;
        }

        private static string AttributeUri(string line)
        {
            var m = Regex.Match(line, "URI=\"([^\"]*)\"");
            return m.Success ? m.Groups[1].Value : null;
        }

        private static string SegmentExt(Uri uri)
        {
            var ext = Path.GetExtension(uri.AbsolutePath);
            return string.IsNullOrEmpty(ext) || ext.Length > 6 ? ".ts" : ext;
        }

        private static void Copy(Job job, Stream input, Stream output)
        {
            var buffer = new byte[65536];
            int read;
            while (!job.Canceled && (read = input.Read(buffer, 0, buffer.Length)) > 0)
            {
                output.Write(buffer, 0, read);
                job.Bytes += read;
                Report(job, VideoDownloadStatus.DownloadStatus.Downloading, false);
            }
        }

        /// <summary>Sends a report to the matching downloaders; a throttled Downloading report is
        /// dropped when the last one of the job is less than ReportInterval ms old.</summary>
        private static void Report(Job job, VideoDownloadStatus.DownloadStatus state, bool force = true)
        {
            if (!force && (job.Canceled || unchecked(Environment.TickCount - job.LastReport) < ReportInterval))
                return;
            job.LastReport = Environment.TickCount;
            var status = job.GetStatus(state);
            ILibDownloader[] receivers;
            lock (downloaders)
            {
                receivers = downloaders.ToArray();
            }
            foreach (var receiver in receivers)
            {
                try
                {
                    if (receiver.IsMyUrl(status.Url)) receiver.UpdateDownloadStatus(status);
                }
                catch (Exception ex)
                {
                    log.ErrorFormat("Error in download status receiver: {0}", ex);
                }
            }
        }

        private sealed class Job
        {
            private readonly CancellationTokenSource cts = new CancellationTokenSource();
            private readonly List<string> segments = new List<string>();
            private HttpWebRequest current;

            public Job(VideoDownloadInformation info)
            {
                Info = info;
                LastReport = Environment.TickCount - ReportInterval;
                cts.Token.Register(() => current?.Abort());
            }

            public VideoDownloadInformation Info { get; }
            public Thread Thread { get; set; }
            public CancellationToken Token => cts.Token;
            public bool Canceled => cts.IsCancellationRequested;
            public int LastReport { get; set; }
            public long Bytes { get; set; }
            /// <summary>Expected bytes of a plain download, -1 when unknown.</summary>
            public long Total { get; set; } = -1;
            /// <summary>Segments of a finished HLS playlist, 0 while unknown.</summary>
            public int SegmentCount { get; set; }

            public string[] Segments
            {
                get { lock (segments) return segments.ToArray(); }
            }

            public void Cancel()
            {
                cts.Cancel();
            }

            public void AddSegment(string file)
            {
                lock (segments) segments.Add(file);
                Bytes += new FileInfo(file).Length;
            }

            public VideoDownloadStatus GetStatus(VideoDownloadStatus.DownloadStatus state)
            {
                const double mb = 1024 * 1024;
                var status = new VideoDownloadStatus { Status = state, Url = Info.RealUrl };
                if (IsHls(Info.VideoType))
                {
                    var files = Segments.Where(File.Exists).ToArray();
                    status.OutFile = string.Join("?", files);
                    status.Size = Bytes / mb;
                    status.Progress = SegmentCount > 0 ? Math.Min(1, files.Length / (double)SegmentCount) : 0;
                }
                else
                {
                    status.OutFile = Info.OutFile;
                    status.Size = (Total > 0 ? Total : Bytes) / mb;
                    status.Progress = Total > 0 ? Math.Min(1, Bytes / (double)Total) : 0;
                }
                return status;
            }

            /// <summary>A request carrying the captured headers; Host only for the captured address.</summary>
            public HttpWebRequest CreateRequest(Uri uri, bool withHost)
            {
                var request = (HttpWebRequest)WebRequest.Create(uri);
                request.Timeout = 30000;
                request.ReadWriteTimeout = 30000;
                foreach (var line in (Info.Request ?? string.Empty).Split('\n'))
                {
                    int colon = line.IndexOf(':');
                    if (colon <= 0 || line.Substring(0, colon).Contains(" ")) continue; // request line
                    var name = line.Substring(0, colon).Trim();
                    var value = line.Substring(colon + 1).Trim();
                    try
                    {
                        switch (name.ToLowerInvariant())
                        {
                            case "host": if (withHost) request.Host = value; break;
                            case "user-agent": request.UserAgent = value; break;
                            case "referer": request.Referer = value; break;
                            case "accept": request.Accept = value; break;
                            case "range": case "if-range": case "if-modified-since": case "if-none-match":
                            case "connection": case "proxy-connection": case "proxy-authorization": case "keep-alive":
                            case "content-length": case "content-type": case "transfer-encoding": case "te":
                            case "accept-encoding": case "expect": case "upgrade": case "date":
                                break;
                            default: request.Headers[name] = value; break;
                        }
                    }
                    catch (ArgumentException)
                    {
                        // A header the framework refuses is left out.
                    }
                }
                current = request;
                if (Canceled) request.Abort();
                return request;
            }

            public string GetString(Uri uri, bool withHost, out Uri responseUri)
            {
                using (var response = (HttpWebResponse)CreateRequest(uri, withHost).GetResponse())
                using (var reader = new StreamReader(response.GetResponseStream(), Encoding.UTF8))
                {
                    responseUri = response.ResponseUri;
                    return reader.ReadToEnd();
                }
            }

            /// <summary>Downloads to file.part and renames it to file when whole.</summary>
            public void Fetch(Uri uri, string file)
            {
                var part = file + ".part";
                using (var response = (HttpWebResponse)CreateRequest(uri, false).GetResponse())
                using (var input = response.GetResponseStream())
                using (var output = new FileStream(part, FileMode.Create, FileAccess.Write))
                {
                    var buffer = new byte[65536];
                    int read;
                    while ((read = input.Read(buffer, 0, buffer.Length)) > 0)
                    {
                        if (Canceled) throw new OperationCanceledException();
                        output.Write(buffer, 0, read);
                    }
                }
                if (File.Exists(file)) File.Delete(file);
                File.Move(part, file);
            }
        }
    }
}
