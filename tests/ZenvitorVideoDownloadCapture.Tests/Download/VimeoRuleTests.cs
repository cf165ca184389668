/*
 * Runs VideoDownloaderVimeo against a TedVimeoServer that answers for the Vimeo page, player and
 * CDN host names. The constructor turns on the proxy and adds one clip before any test code runs.
 * Initialization is reached through VimeoProbe, which exposes the protected InterInitialize
 * without starting a download. Other tests round-trip a task through ToXml and FromXml, or resume
 * a half-kept segment. xUnit makes a new instance for each test, so each test gets its own server
 * and folder, and Dispose removes them.
 */
using System;
using System.IO;
using System.Linq;
using System.Threading;
using Xunit;
using Zenvitor.Net.Video;
using Zenvitor.VideoDownloadCapture;
using Zenvitor.VideoDownloadCapture.Download;

namespace Zenvitor.Tests.Download
{
    /// <summary>
    /// How VideoDownloaderVimeo reads a clip page, the player config and master.json (served
    /// through the proxy setting), and how it saves and restores itself.
    /// </summary>
    public class VimeoRuleTests : IDisposable
    {
        /// <summary>
        /// Created per test instance; the three host names are the ones the downloader's requests
        /// are answered for.
        /// </summary>
        private readonly TedVimeoServer site = new TedVimeoServer("vimeo.com", "player.vimeo.com", "skyfire.vimeocdn.com");

        private class VimeoProbe : VideoDownloaderVimeo
        {
            /// <summary>
            /// The base constructor always gets the server's clip page, so only the quality varies
            /// between probes.
            /// </summary>
            public VimeoProbe(enumVideoQuality q) : base(TedVimeoServer.VimeoPage, q) { }
            public InitializeResult Init() { return InterInitialize(); }
        }

        public VimeoRuleTests()
        {
            // Must run before any probe, or the downloader's requests would not reach this server.
            site.BeProxy();
            // The title holds ':', '/' and '?', and the FileName check shows they are dropped: "A
            // clip: part/1?" becomes "A clip part1.mp4".
            site.AddVimeoClip("A clip: part/1?");
        }

        /// <summary>
        /// Sizes of the stream files as the server hands them out, so expected totals follow the
        /// fixture and are not fixed numbers.
        /// </summary>
        private long Video720 { get { return new FileInfo(Path.Combine(site.Dir, "vv.mp4")).Length; } }
        private long Audio128 { get { return new FileInfo(Path.Combine(site.Dir, "va.m4a")).Length; } }

        [Fact]
        public void StreamsPickedByWidthThresholdElseWidestAndHighestAudioBitrate()
        {
            var high = new VimeoProbe(enumVideoQuality.High).Init();
            Assert.Equal(VideoDownloader.DownloadStatus.Initialized, high.Status);
            Assert.Equal("A clip part1.mp4", high.FileName);
            // The size is the sum of the chosen streams' segment sizes.
            Assert.Equal(Video720 + Audio128, high.Size);
            // Low picks a different video stream of 30 bytes and keeps the same audio; Medium
            // picks the same streams as High in this fixture.
            Assert.Equal(30 + Audio128, new VimeoProbe(enumVideoQuality.Low).Init().Size);
            Assert.Equal(Video720 + Audio128, new VimeoProbe(enumVideoQuality.Medium).Init().Size);
        }

        [Fact]
        public void NoAudioWithBitrateOrNoPageConfigFails()
        {
            // Zeroing both bitrates, 128000 and 64000, leaves no audio stream with a bitrate, so
            // initialization fails.
            site.Add(TedVimeoServer.VimeoMaster, TedVimeoServer.VimeoMasterJson(100, 50).Replace("\"bitrate\":128000", "\"bitrate\":0").Replace("\"bitrate\":64000", "\"bitrate\":0"), "application/json");
            Assert.Equal(VideoDownloader.DownloadStatus.Failed, new VimeoProbe(enumVideoQuality.High).Init().Status);
            // Overwrites the page for the rest of this test only; a page without the player config
            // also fails.
            site.Add(TedVimeoServer.VimeoPage, "<html>private video</html>");
            Assert.Equal(VideoDownloader.DownloadStatus.Failed, new VimeoProbe(enumVideoQuality.High).Init().Status);
        }

        [Fact]
        public void SavedTaskComesBackWithItsQualityPathsAndStatus()
        {
            // Low quality and Failed status differ from the defaults, so the checks prove they are
            // saved and not re-created.
            var vimeo = new VideoDownloaderVimeo(TedVimeoServer.VimeoPage, enumVideoQuality.Low)
            {
                FileName = "clip.mp4",
                OutFile = Path.Combine(site.Dir, "clip.mp4"),
                TempPath = Path.Combine(site.Dir, "cache"),
                Size = 99,
                Status = VideoDownloader.DownloadStatus.Failed,
            };
            // FromXml returns the base type; IsType also proves it rebuilt the Vimeo subclass.
            var back = Assert.IsType<VideoDownloaderVimeo>(VideoDownloader.FromXml(vimeo.ToXml(), null));
            Assert.Equal(TedVimeoServer.VimeoPage, back.Url);
            Assert.Equal(enumVideoQuality.Low, back.Quality);
            Assert.Equal(vimeo.OutFile, back.OutFile);
            Assert.Equal(vimeo.TempPath, back.TempPath);
            Assert.Equal(99, back.Size);
            Assert.Equal(VideoDownloader.DownloadStatus.Failed, back.Status);
        }

        [Fact]
        public void KeptPartIsReplacedWhenTheServerIgnoresTheRange()
        {
            var cache = Path.Combine(site.Dir, "cache");
            Directory.CreateDirectory(cache);
            var video = File.ReadAllBytes(Path.Combine(site.Dir, "vv.mp4"));
            // The first segment's temp file is kept with half the video, as an interrupted
            // download would leave it.
            File.WriteAllBytes(Path.Combine(cache, "000000.temp_"), video.Take(video.Length / 2).ToArray());
            // The server now sends the whole file despite a Range request, so the kept half must
            // be replaced and not appended to; otherwise the joined file would not reach Done with
            // a 3 s duration.
            site.Get("https://skyfire.vimeocdn.com/1/sep/video/media/v720.mp4").NoRanges = true;
            AppSettings.DownloadOutputType = 0;
            // The FFmpeg library is set up before Start, as the run ends in a merge step.
            Zenvitor.Media.FFMpeg.CommonClass.InitFFMpegDll(false);
            // Saved with its temp folder, as a stopped task comes back after a restart.
            var xml = new VideoDownloaderVimeo(TedVimeoServer.VimeoPage) { FileName = "clip.mp4", OutFile = Path.Combine(site.Dir, "clip.mp4"), TempPath = cache }.ToXml();
            xml.SetAttributeValue("Specify", "1");
            // Reading the task back from XML is what makes it pick up the kept TempPath.
            var vimeo = VideoDownloader.FromXml(xml, null);
            // The helper executable sits in the program folder only while the download runs.
            using (new VsffmpegInProgramFolder())
            {
                vimeo.Start();
                // Polls every 100 ms for up to 60 s; a timeout shows up as a wrong status, not a
                // hang.
                var end = DateTime.Now.AddSeconds(60);
                while (vimeo.IsRunning && DateTime.Now < end) Thread.Sleep(100);
            }
            Assert.Equal(VideoDownloader.DownloadStatus.Done, vimeo.Status);
            Assert.Equal(3, vimeo.Duration);
        }

        public void Dispose()
        {
            site.Dispose();
        }
    }
}
