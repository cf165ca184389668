/*
 * Runs the program end to end against the local TedVimeoServer acting as its proxy. Ted and Vimeo
 * page addresses go in as the Download button does, and detected media goes in as the capture
 * does. Each job is waited to Done, then checked with ffprobe for codecs and duration or compared
 * byte for byte with the served file. One fixture is shared by the whole class and the tests run
 * in name order, so they share the site, the settings and the session; Job5 swaps that session.
 * StartAndStopTrio leaves three stopped, part-downloaded jobs and a log of only their requests,
 * which AssertWholeAndResumed then checks.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using Xunit;
using Zenvitor.Net.Video;
using Zenvitor.Tests.Start;
using Zenvitor.VideoDownloadCapture;
using Zenvitor.VideoDownloadCapture.Controls;
using Zenvitor.VideoDownloadCapture.Download;
using Status = Zenvitor.VideoDownloadCapture.Download.VideoDownloader.DownloadStatus;

namespace Zenvitor.Tests.Download
{
    /// <summary>
    /// The program with its proxy setting pointed at a local site that plays ted.com, vimeo.com
    /// and a page whose media the capture found; the jobs follow one run and a restart.
    /// </summary>
    public sealed class TedVimeoPassiveFixture : IDisposable
    {
        /// <summary>
        /// The server makes a certificate for these hosts and its validation callback accepts it,
        /// so the fixed https addresses reach it through CONNECT tunnels.
        /// </summary>
        public readonly TedVimeoServer Site = new TedVimeoServer("www.ted.com", "hls.ted.com", "vimeo.com", "player.vimeo.com", "skyfire.vimeocdn.com");
        public readonly string OutDir;
        public ProgramSession P;
        private readonly VsffmpegInProgramFolder helper = new VsffmpegInProgramFolder();

        public TedVimeoPassiveFixture()
        {
            // The proxy must be set before the session starts, since the program reads it into its
            // default proxy at start.
            Site.BeProxy();
            P = new ProgramSession();
            // OutDir lies inside Site.Dir, so the site's Dispose deletes the downloaded files too.
            OutDir = Path.Combine(Site.Dir, "out");
            AppSettings.DownloadOutputDir = OutDir;
            Directory.CreateDirectory(OutDir);
        }

        public void Dispose()
        {
            // The program goes first, while the site still answers; the site then restores the old
            // proxy and deletes its folder.
            P.Dispose();
            Site.Dispose();
            helper.Dispose();
        }
    }

    [TestCaseOrderer("Zenvitor.Tests.Start.ByNameOrderer", "ZenvitorVideoDownloadCapture.Tests")]
    public class TedVimeoPassiveJobTests : IClassFixture<TedVimeoPassiveFixture>
    {
        private readonly TedVimeoPassiveFixture f;
        private TedVimeoServer site { get { return f.Site; } }
        /// <summary>
        /// Read through f.P on each use, because Job5 replaces the session and later calls must
        /// reach the new one.
        /// </summary>
        private ProgramSession p { get { return f.P; } }

        public TedVimeoPassiveJobTests(TedVimeoPassiveFixture fixture)
        {
            f = fixture;
        }

        private DownloadTabPage Page { get { return p.Field<DownloadTabPage>("downloadTabPage"); } }
        /// <summary>
        /// Copied to an array on the UI thread so callers can enumerate it from the test thread.
        /// </summary>
        private VideoDownloader[] Downloaders { get { return p.Ui(() => Page.Downloaders.ToArray()); } }

        /// <summary>Adds an address as the Download button does; the trial lets it through as on fresh settings.</summary>
        private VideoDownloader AddUrl(string url)
        {
            AppSettings.DownloadCompletedConcurrencyCus = 0;
            p.Ui(() => VDCMainForm.DownloadActiveUrl("", url, false));
            // The job reaches the list asynchronously, so it is waited for by address.
            return Listed(url);
        }

        private VideoDownloader AddPassive(string path, enumProtocolType type, int delay)
        {
            var url = "http://127.0.0.1:" + site.Port + path;
            var name = Path.GetFileName(path);
            var route = site.Get(url);
            // Delay pauses before the answer and after each 16 KB of the body.
            route.Delay = delay;
            p.Ui(() => VDCMainForm.DownloadPassive(new VideoDownloadInformation
            {
                Url = "http://127.0.0.1:" + site.Port + "/watch.html",
                RealUrl = url,
                OutFile = name,
                VideoType = type,
                Size = route.Body.Length / 1024.0 / 1024.0,
                Request = "GET " + path + " HTTP/1.1\r\nHost: 127.0.0.1:" + site.Port + "\r\nUser-Agent: Test/1.0\r\nReferer: http://127.0.0.1/watch.html",
            }));
            // Passive jobs are found by their media address, which is set as RealUrl.
            return Listed(url);
        }

        private VideoDownloader Listed(string url)
        {
            VideoDownloader d = null;
            // Either address may match, so a page job is found by its page and a passive job by
            // its media.
            ProgramSession.Wait(() => (d = Downloaders.FirstOrDefault(x => x.Url == url || x.RealUrl == url)) != null, "listed " + url);
            return d;
        }

        private static void WaitEnd(VideoDownloader d)
        {
            // Stops waiting once the job is idle and past None and Inited, so a Failed or Stopped
            // end fails the assert below instead of waiting on.
            ProgramSession.Wait(() => !d.IsRunning && d.Status != Status.None && d.Status != Status.Inited, "end of " + d.Url, 120);
            Assert.Equal(Status.Done, d.Status);
        }

        /// <summary>codec,type of each stream; then the duration in seconds.</summary>
        private static string Probe(string file)
        {
            // With csv and p=0, ffprobe prints one line per stream and then the duration, which
            // gives for example "h264,video;aac,audio;4.010000".
            var psi = new ProcessStartInfo("ffprobe", "-v error -show_entries stream=codec_name,codec_type:format=duration -of csv=p=0 \"" + file + "\"") { UseShellExecute = false, RedirectStandardOutput = true };
            using (var pr = Process.Start(psi))
                return string.Join(";", pr.StandardOutput.ReadToEnd().Split(new[] { '\n' }, StringSplitOptions.RemoveEmptyEntries).Select(s => s.Trim()));
        }

        private static double Duration(string file)
        {
            // The duration is the last field; the invariant culture reads ffprobe's dot decimal on
            // any locale.
            return double.Parse(Probe(file).Split(';').Last(), System.Globalization.CultureInfo.InvariantCulture);
        }

        [Fact]
        public void Job1_TedTalkAddressDownloadsVideoAndAudioHlsMergedIntoOneFile()
        {
            // The default slug names the output local_test_talk.mp4, and the talk lasts 4 seconds.
            site.AddTedTalk();
            var d = AddUrl(TedVimeoServer.TedPage);
            Assert.IsType<VideoDownloaderTed>(d);
            WaitEnd(d);

            Assert.Equal(Path.Combine(f.OutDir, "local_test_talk.mp4"), d.OutFile);
            // The video playlist is made without audio and the audio one separately, so one file
            // holding both streams shows the merge.
            Assert.StartsWith("h264,video;aac,audio;", Probe(d.OutFile));
            Assert.InRange(Duration(d.OutFile), 3.8, 4.3);
            Assert.Equal(1.0, d.Progress);
        }

        [Fact]
        public void Job2_VimeoAddressDownloadsVideoAndAudioMergedIntoOneFile()
        {
            // The title becomes the file name; the clip lasts 3 seconds by default.
            site.AddVimeoClip("Clip Two");
            var d = AddUrl(TedVimeoServer.VimeoPage);
            Assert.IsType<VideoDownloaderVimeo>(d);
            WaitEnd(d);

            Assert.Equal(Path.Combine(f.OutDir, "Clip Two.mp4"), d.OutFile);
            Assert.StartsWith("h264,video;aac,audio;", Probe(d.OutFile));
            Assert.InRange(Duration(d.OutFile), 2.9, 3.2);
            Assert.Equal(1.0, d.Progress);
        }

        [Fact]
        public void Job3_DetectedPlainFileAndHlsPlaylistAreDownloaded()
        {
            site.Ffmpeg("-f lavfi -i testsrc=size=320x240:rate=25:duration=3 -f lavfi -i sine=duration=3 -c:v libx264 -pix_fmt yuv420p -c:a aac -shortest clip.mp4");
            site.Add("http://127.0.0.1/media/clip.mp4", File.ReadAllBytes(Path.Combine(site.Dir, "clip.mp4")), "video/mp4");
            // A keyframe every 25 frames with 1-second segments gives five segments, and list size
            // 0 keeps all of them in the playlist.
            site.Ffmpeg("-f lavfi -i testsrc=size=320x240:rate=25:duration=5 -f lavfi -i sine=duration=5 -c:v libx264 -g 25 -pix_fmt yuv420p -c:a aac -shortest -f hls -hls_time 1 -hls_list_size 0 -hls_segment_filename live_%03d.ts live.m3u8");
            site.AddFiles("http://127.0.0.1/hls/", "live");

            var plain = AddPassive("/media/clip.mp4", enumProtocolType.Common, 0);
            var hls = AddPassive("/hls/live.m3u8", enumProtocolType.M3U8, 0);
            Assert.IsType<VideoDownloaderPassive>(plain);
            WaitEnd(plain);
            WaitEnd(hls);

            // The plain file must arrive unchanged, byte for byte.
            Assert.Equal(File.ReadAllBytes(Path.Combine(site.Dir, "clip.mp4")), File.ReadAllBytes(Path.Combine(f.OutDir, "clip.mp4")));
            // The HLS job is saved as .ts under the playlist's name.
            Assert.Equal(Path.Combine(f.OutDir, "live.ts"), hls.OutFile);
            Assert.StartsWith("h264,video;aac,audio;", Probe(hls.OutFile));
            Assert.InRange(Duration(hls.OutFile), 4.8, 5.3);
            Assert.Equal(2, AppSettings.DownloadCompletedConcurrencyDec);
        }

        /// <summary>
        /// A slow Ted talk, Vimeo clip and detected file, named after the job, each stopped once it
        /// is downloading; the site holds the Vimeo video and the detected file half-way until their
        /// stop has been seen, so the resume has to ask for the rest.
        /// </summary>
        private VideoDownloader[] StartAndStopTrio(string job)
        {
            // Serve adds to the log from its own threads, hence the lock; clearing it leaves only
            // this trio's requests for the range checks.
            lock (site.Log) site.Log.Clear();
            // 8 seconds long, with each segment delayed 300 ms, so the talk is still downloading
            // when it is stopped.
            var tedPage = site.AddTedTalk(job + "_talk", 8, 300);
            // The id only changes the page address; master.json and the media addresses are fixed,
            // so each call replaces the previous clip's files.
            var vimeoPage = site.AddVimeoClip("Clip " + job, 6, 400, job);
            site.Ffmpeg("-f lavfi -i testsrc=size=320x240:rate=25:duration=8 -c:v libx264 -b:v 500k -pix_fmt yuv420p " + job + ".mp4");
            site.Add("http://127.0.0.1/media/" + job + ".mp4", File.ReadAllBytes(Path.Combine(site.Dir, job + ".mp4")), "video/mp4");
            var held = new[] { site.Get("https://skyfire.vimeocdn.com/1/sep/video/media/v720.mp4"), site.Get("http://127.0.0.1/media/" + job + ".mp4") };
            foreach (var route in held)
                route.HoldAt = route.Body.Length / 2;
            var tasks = new[] { AddUrl(tedPage), AddUrl(vimeoPage), AddPassive("/media/" + job + ".mp4", enumProtocolType.Common, 300) };
            // Tasks 1 and 2 map to held[0] and held[1] through index minus one; the Ted talk,
            // which is not held, is stoppable once its progress is above zero.
            Func<VideoDownloader, bool> stoppable = d => d == tasks[0] ? d.Status == Status.Downloading && d.Progress > 0 : held[Array.IndexOf(tasks, d) - 1].Held.IsSet;
            var running = tasks.ToList();
            // Each poll stops whatever has become stoppable and drops it, until none is left
            // running.
            ProgramSession.Wait(() =>
            {
                foreach (var d in running.Where(stoppable).ToArray())
                {
                    p.Ui(() => d.Stop(true));
                    running.Remove(d);
                }
                return running.Count == 0;
            }, "each stopped while downloading", 90);
            // Released is set only once every stop is seen; otherwise a held answer could finish
            // the file. It must be set before the resume, or a ranged request past HoldAt would
            // hold again for up to two minutes.
            ProgramSession.Wait(() => !tasks.Any(d => d.IsRunning), "each stop seen");
            Array.ForEach(held, route => route.Released.Set());
            Assert.All(tasks, d => Assert.Contains(d.Status, new[] { Status.Stopped, Status.Inited }));
            // Strictly between 0 and 1, so each job is stopped part-way and not before or after
            // its download.
            Assert.All(tasks, d => Assert.InRange(d.Progress, 0.0001, 0.999));
            return tasks;
        }

        private void AssertWholeAndResumed(VideoDownloader[] tasks, string job)
        {
            // Tasks hold the 8-second talk, then the 6-second clip, then the detected file.
            Assert.StartsWith("h264,video;aac,audio;", Probe(tasks[0].OutFile));
            Assert.InRange(Duration(tasks[0].OutFile), 7.8, 8.3);
            Assert.StartsWith("h264,video;aac,audio;", Probe(tasks[1].OutFile));
            Assert.InRange(Duration(tasks[1].OutFile), 5.9, 6.2);
            Assert.Equal(File.ReadAllBytes(Path.Combine(site.Dir, job + ".mp4")), File.ReadAllBytes(tasks[2].OutFile));
            // The resume asks for the rest of the part the stop kept.
            Assert.Contains(site.Log, l => System.Text.RegularExpressions.Regex.IsMatch(l, "^https://skyfire.vimeocdn.com/1/sep/video/media/v720.mp4 bytes=[1-9]"));
            Assert.Contains(site.Log, l => System.Text.RegularExpressions.Regex.IsMatch(l, "^http://127.0.0.1/media/" + job + ".mp4 bytes=[1-9]"));
        }

        [Fact]
        public void Job4_EachStopsAndResumesToTheEnd()
        {
            var tasks = StartAndStopTrio("stop4");
            p.Ui(() => Array.ForEach(tasks, d => d.Start()));
            Array.ForEach(tasks, WaitEnd);
            AssertWholeAndResumed(tasks, "stop4");
        }

        [Fact]
        public void Job5_EachComesBackAfterARestartAndResumes()
        {
            var tasks = StartAndStopTrio("restart5");
            // Quit; the old objects stop hearing the engine, as with a new process.
            var old = Downloaders;
            p.Dispose();
            // The engine outlives the disposed session in this process, so the old downloaders are
            // unregistered as a new process would never have had them.
            foreach (var d in old.OfType<ILibDownloader>())
                LibDownload.DownloadEngine.Unregister(d);
            // The new session reuses the old data folder, so the stopped jobs are loaded again;
            // the finally clears it so later sessions start fresh.
            ProgramSession.ReuseDataDir = p.DataDir;
            try
            {
                // Set through the fixture so p and the fixture's Dispose use the new session.
                f.P = new ProgramSession();
            }
            finally
            {
                ProgramSession.ReuseDataDir = null;
            }
            var back = tasks.Select(d => Listed(d.RealUrl)).ToArray();
            Assert.Equal(tasks.Select(d => d.GetType()), back.Select(d => d.GetType()));
            // Reloaded jobs must come back Stopped, with the same types and output files as before
            // the restart.
            Assert.All(back, d => Assert.Equal(Status.Stopped, d.Status));
            Assert.Equal(tasks.Select(d => d.OutFile), back.Select(d => d.OutFile));
            p.Ui(() => Array.ForEach(back, d => d.Start()));
            Array.ForEach(back, WaitEnd);
            AssertWholeAndResumed(back, "restart5");
        }

        [Fact]
        public void Job6_TedTalkWithAudioOutputEndsDoneAsMp3()
        {
            var page = site.AddTedTalk("audio6_talk");
            // Output type 1 with mp3 audio makes the talk end as an .mp3 file holding only an
            // audio stream.
            AppSettings.DownloadOutputType = 1;
            AppSettings.DownloadAudioFormat = "mp3";
            try
            {
                var d = AddUrl(page);
                WaitEnd(d);
                Assert.Equal(Path.Combine(f.OutDir, "audio6_talk.mp3"), d.OutFile);
                Assert.StartsWith("mp3,audio;", Probe(d.OutFile));
            }
            finally
            {
                // Reset in finally so later tests get video output even if an assert fails.
                AppSettings.DownloadOutputType = 0;
            }
        }
    }
}
