/*
 * Serves a talk page and its HLS master playlist from a local TedVimeoServer answering for two
 * host names and set up with BeProxy. It checks how VideoDownloaderTed picks its video and audio
 * playlists, when it fails, and how it saves. TedProbe runs only the initialize step, so a test
 * sees the chosen playlists through IsMyUrl without downloading. Init swaps in the manifest for
 * each case before probing. The constructor registers the default page, and single tests override
 * it with site.Add.
 */
using System;
using System.IO;
using System.Xml.Linq;
using Xunit;
using Zenvitor.Net.Video;
using Zenvitor.VideoDownloadCapture;
using Zenvitor.VideoDownloadCapture.Download;

namespace Zenvitor.Tests.Download
{
    /// <summary>
    /// How VideoDownloaderTed reads a talk page and its master playlist (served through the proxy
    /// setting), and how it saves and restores itself.
    /// </summary>
    public class TedRuleTests : IDisposable
    {
        private readonly TedVimeoServer site = new TedVimeoServer("www.ted.com", "hls.ted.com");

        /// <summary>Runs the downloader's own InterInitialize.</summary>
        private class TedProbe : VideoDownloaderTed
        {
            /// <summary>
            /// Calls InterInitialize from a subclass so a test can run initialization alone.
            /// </summary>
            public TedProbe(enumVideoQuality q) : base(TedVimeoServer.TedPage, q) { }
            public InitializeResult Init() { return InterInitialize(); }
        }

        public TedRuleTests()
        {
            site.BeProxy();
            // playerData is a JSON string nested in the page text with backslash-escaped quotes;
            // its stream entry is the master playlist URL, here with a query string.
            site.Add(TedVimeoServer.TedPage, "x \"playerData\":\"{\\\"a\\\":\\\"https://cdn.ted.com/p.jpg\\\",\\\"stream\\\":\\\"" + TedVimeoServer.TedBase + "manifest.m3u8?intro=1\\\"}\"");
        }

        private TedProbe Init(enumVideoQuality q, string manifest, VideoDownloader.DownloadStatus expected = VideoDownloader.DownloadStatus.Initialized)
        {
            // Registering the manifest path again replaces the previous case's playlist.
            site.Add(TedVimeoServer.TedBase + "manifest.m3u8", manifest, "application/vnd.apple.mpegurl");
            var probe = new TedProbe(q);
            var result = probe.Init();
            Assert.Equal(expected, result.Status);
            if (expected == VideoDownloader.DownloadStatus.Initialized)
                Assert.Equal("local_test_talk.mp4", result.FileName);
            return probe;
        }

        [Fact]
        public void VideoPickedByWidthThresholdIncludingIFramePlaylistsElseWidest()
        {
            var manifest = TedVimeoServer.TedManifest("video/v480.m3u8", "audio/es.m3u8", "audio/en.m3u8", iframe: true);
            // SD picks v480 and HD the 720 I-frame playlist, so I-frame entries take part in the
            // width test.
            Assert.True(Init(enumVideoQuality.SD, manifest).IsMyUrl(TedVimeoServer.TedBase + "video/v480.m3u8"));
            Assert.True(Init(enumVideoQuality.HD, manifest).IsMyUrl(TedVimeoServer.TedBase + "video/iframe720.m3u8"));
            // Without I-frame entries no playlist reaches FHD's threshold, so the widest, v480, is
            // taken rather than v240.
            var fhd = Init(enumVideoQuality.FHD, TedVimeoServer.TedManifest("video/v480.m3u8", "audio/es.m3u8", "audio/en.m3u8"));
            Assert.True(fhd.IsMyUrl(TedVimeoServer.TedBase + "video/v480.m3u8"));
            Assert.False(fhd.IsMyUrl(TedVimeoServer.TedBase + "video/v240.m3u8"));
        }

        [Fact]
        public void AudioIsTheLaterDefaultEntryElseTheFirst()
        {
            // en is the later DEFAULT=YES audio entry and is chosen over es.
            var withDefault = Init(enumVideoQuality.FHD, TedVimeoServer.TedManifest("video/v480.m3u8", "audio/es.m3u8", "audio/en.m3u8"));
            Assert.True(withDefault.IsMyUrl(TedVimeoServer.TedBase + "audio/en.m3u8"));
            Assert.False(withDefault.IsMyUrl(TedVimeoServer.TedBase + "audio/es.m3u8"));

            // Removing the DEFAULT attributes leaves no default, so the first audio entry, es, is
            // taken.
            var plain = TedVimeoServer.TedManifest("video/v480.m3u8", "audio/es.m3u8", "audio/en.m3u8").Replace("AUTOSELECT=YES,DEFAULT=YES,", "");
            Assert.True(Init(enumVideoQuality.FHD, plain).IsMyUrl(TedVimeoServer.TedBase + "audio/es.m3u8"));
        }

        [Fact]
        public void PageWithoutPlayerDataOrManifestFails()
        {
            site.Add(TedVimeoServer.TedPage, "<html>no player here</html>");
            // The manifest is empty in both cases: the first page lacks playerData and the second
            // has it without a stream; both must end Failed.
            Init(enumVideoQuality.FHD, "", VideoDownloader.DownloadStatus.Failed);
            site.Add(TedVimeoServer.TedPage, "\"playerData\":\"{}\"");
            Init(enumVideoQuality.FHD, "", VideoDownloader.DownloadStatus.Failed);
        }

        [Fact]
        public void TalkWhoseStreamsGiveNoPartsFails()
        {
            // The playlists the master names are not on the site: both streams end with no part.
            site.Add(TedVimeoServer.TedBase + "manifest.m3u8", TedVimeoServer.TedManifest("video/v480.m3u8", "audio/es.m3u8", "audio/en.m3u8"), "application/vnd.apple.mpegurl");
            // A full start uses the static AppSettings paths, so they are pointed inside the site
            // folder.
            AppSettings.UserAppDataPath = Path.Combine(site.Dir, "data");
            AppSettings.DownloadOutputDir = Path.Combine(site.Dir, "out");
            var ted = new VideoDownloaderTed(TedVimeoServer.TedPage, enumVideoQuality.SD);
            ted.Start();
            var end = DateTime.Now.AddSeconds(30);
            while (ted.IsRunning && DateTime.Now < end) System.Threading.Thread.Sleep(100);
            Assert.Equal(VideoDownloader.DownloadStatus.Failed, ted.Status);
            ted.Delete(false);
        }

        [Fact]
        public void SavedTaskComesBackWithItsPathsAndStatus()
        {
            var ted = new VideoDownloaderTed(TedVimeoServer.TedPage, enumVideoQuality.HD)
            {
                FileName = "talk.mp4",
                OutFile = Path.Combine(site.Dir, "talk.mp4"),
                TempPath = Path.Combine(site.Dir, "cache"),
                Size = 1234,
                Status = VideoDownloader.DownloadStatus.Stopped,
            };
            // Parsing the saved text back checks that the attributes survive conversion to a
            // string, not just the in-memory element.
            var xml = XElement.Parse(ted.ToXml().ToString());
            var back = Assert.IsType<VideoDownloaderTed>(VideoDownloader.FromXml(xml, null));
            Assert.Equal(TedVimeoServer.TedPage, back.Url);
            Assert.Equal(ted.OutFile, back.OutFile);
            Assert.Equal(ted.TempPath, back.TempPath);
            Assert.Equal("talk.mp4", back.FileName);
            Assert.Equal(1234, back.Size);
            Assert.Equal(VideoDownloader.DownloadStatus.Stopped, back.Status);
            Assert.Equal("ted.com", back.Source);

            ted.Status = VideoDownloader.DownloadStatus.Done;
            // A Done status also survives the save.
            Assert.Equal(VideoDownloader.DownloadStatus.Done, VideoDownloader.FromXml(ted.ToXml(), null).Status);
        }

        public void Dispose()
        {
            site.Dispose();
        }
    }
}
