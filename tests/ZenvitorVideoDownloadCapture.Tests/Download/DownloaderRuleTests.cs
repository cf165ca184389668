/*
 * Drives VideoDownloaderActive against LocalSite, an in-process HTTP server, with a preset title
 * and a single mp4 format, so no page is read. Each test builds a fresh site and output folder in
 * the constructor. The constructor also points the static AppSettings paths at them and renders a
 * twelve-second clip with ffmpeg. xUnit makes a new instance per test, so every test starts from
 * this setup. Tests start a task and poll with WaitFor until the background work ends. They then
 * check status, files, the recorded Range headers and the static ExistPaths reservations.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Threading;
using Xunit;
using Zenvitor.Net.Video;
using Zenvitor.VideoDownloadCapture;
using Zenvitor.VideoDownloadCapture.Download;
using Status = Zenvitor.VideoDownloadCapture.Download.VideoDownloader.DownloadStatus;

namespace Zenvitor.Tests.Download
{
    /// <summary>
    /// The rules the download jobs rest on, through VideoDownloaderActive with a preset format
    /// (no page reading): status transitions, stop and resume, reserved paths, the saved list,
    /// and VideoFileHelper.ConcatVideos' groups.
    /// </summary>
    public class DownloaderRuleTests : IDisposable
    {
        private readonly LocalSite site = new LocalSite();
        private readonly string outDir;
        private readonly byte[] clip;

        public DownloaderRuleTests()
        {
            // AppSettings is static, so these settings reach every downloader created during the
            // test, including ones rebuilt by FromXml.
            AppSettings.UserAppDataPath = Path.Combine(site.Dir, "data");
            outDir = Path.Combine(site.Dir, "out");
            Directory.CreateDirectory(outDir);
            AppSettings.DownloadOutputDir = outDir;
            AppSettings.DownloadOutputType = 0;
            Zenvitor.Media.FFMpeg.CommonClass.InitFFMpegDll(false);
            // Twelve seconds at 25 fps; the stop-and-resume test checks Duration against this 12.
            clip = site.Media("clip.mp4", "-f lavfi -i testsrc=size=320x240:rate=25 -t 12 -c:v libx264 -pix_fmt yuv420p -g 300");
        }

        public void Dispose()
        {
            site.Dispose();
        }

        /// <summary>
        /// Builds a task whose format list holds one mp4 item at the given site path. The page URL
        /// gets a fresh GUID, so two tasks with the same title still differ by Url.
        /// </summary>
        private VideoDownloaderActive Active(string title, string mediaPath)
        {
            var item = new SpideredVideoFormatItem { FormatID = "f1", ExtensionName = "mp4", VideoUrl = site.Base + mediaPath, Width = 320, Height = 240 };
            return new VideoDownloaderActive(site.Base + "page/" + Guid.NewGuid().ToString("N"), enumVideoQuality.格式)
            {
                PresetVideoInfo = new SpideredVideoInfo { Title = title },
                PresetVideoQualityInfo = new SpideredVideoQualityInfo { Items = new SpideredBasicVideoInfo[] { item } },
            };
        }

        /// <summary>
        /// Polls the condition every 50 ms against the wall clock. Once the limit passes it throws
        /// TimeoutException carrying the description, so a hung download fails the test instead of
        /// blocking it.
        /// </summary>
        private static void WaitFor(Func<bool> condition, string what, int seconds = 60)
        {
            var end = DateTime.Now.AddSeconds(seconds);
            while (!condition())
            {
                if (DateTime.Now > end) throw new TimeoutException(what);
                Thread.Sleep(50);
            }
        }

        [Fact]
        public void StopKeepsThePartialFileAndStartGoesOnFromItWithARange()
        {
            // A 300 ms pause after each 8 KB keeps the download slow enough to stop part way.
            site.Add("/slow.mp4", clip, "video/mp4", 300);
            var d = Active("Resumed Clip", "slow.mp4");
            var seen = new List<Status>();
            // The handler records d.Status at each event, under a lock since it may run on the
            // download thread while the test reads the list.
            d.StatusChanged += (s, e) => { lock (seen) seen.Add(d.Status); };

            d.Start();
            // Progress above 0.1 means bytes are already on disk before Stop, so the partial file
            // checked next is non-empty.
            WaitFor(() => d.Status == Status.Downloading && d.Progress > 0.1, "downloading");
            d.Stop();
            Assert.Equal(Status.Stopped, d.Status);
            // The partial download is the one file in TempPath whose name ends with an underscore.
            var partial = Directory.GetFiles(d.TempPath, "*_").Single();
            long kept = new FileInfo(partial).Length;
            Assert.InRange(kept, 1, clip.Length - 1);
            // Waiting 600 ms and then rereading the size shows that nothing still writes to the
            // partial file after Stop returns.
            Thread.Sleep(600);
            Assert.Equal(kept, new FileInfo(partial).Length);

            d.Start();
            WaitFor(() => !d.IsRunning, "end");
            Assert.Equal(Status.Done, d.Status);
            Assert.Equal(clip, File.ReadAllBytes(d.OutFile));
            Assert.Equal(Path.Combine(outDir, "Resumed Clip.mp4"), d.OutFile);
            Assert.False(Directory.Exists(d.TempPath));
            // The second start asks for bytes from exactly the kept length; for example, a
            // 40000-byte partial gives the logged entry "/slow.mp4 bytes=40000-".
            Assert.Contains("/slow.mp4 bytes=" + kept + "-", site.Ranges);
            Assert.Equal(1.0, d.Progress);
            Assert.Equal(12, d.Duration);
            // Each Start passes Initializing and Initialized again; only the run that completes
            // goes through Merging before Done.
            lock (seen)
                Assert.Equal("Initializing Initialized Downloading Stopped Initializing Initialized Downloading Merging Done", string.Join(" ", seen));

            // A finished task neither stops nor starts again.
            d.Stop();
            d.Start();
            Assert.Equal(Status.Done, d.Status);
        }

        [Fact]
        public void AMissingMediaFailsWithTheReasonAndStartsAgainOnceServed()
        {
            // late.mp4 is not yet a route, so LocalSite answers 404 and the failure's inner
            // exception carries that code.
            var d = Active("Late Clip", "late.mp4");
            d.Start();
            WaitFor(() => !d.IsRunning, "end");
            Assert.Equal(Status.Failed, d.Status);
            Assert.Contains("404", d.Exception.InnerException.Message);

            // Adding the route afterwards shows that a Failed task can be started again and
            // complete.
            site.Add("/late.mp4", clip, "video/mp4");
            d.Start();
            WaitFor(() => !d.IsRunning, "end");
            Assert.Equal(Status.Done, d.Status);
            Assert.Equal(clip, File.ReadAllBytes(Path.Combine(outDir, "Late Clip.mp4")));
        }

        [Fact]
        public void TasksOfOneTitleGetTheirOwnOutputAndTempPathsBesideAnExistingFile()
        {
            // Both tasks fetch the same slow route at once, so neither finishes before the other
            // has chosen its paths.
            site.Add("/slow2.mp4", clip, "video/mp4", 10);
            // A file already holding the plain name forces both tasks onto numbered names, and it
            // must stay untouched.
            File.WriteAllText(Path.Combine(outDir, "Same.mp4"), "kept");
            var a = Active("Same", "slow2.mp4");
            var b = Active("Same", "slow2.mp4");
            a.Start();
            b.Start();
            WaitFor(() => !a.IsRunning && !b.IsRunning, "both end");

            // The names are sorted because which task takes (1) and which takes (2) depends on
            // timing.
            Assert.Equal(new[] { "Same (1).mp4", "Same (2).mp4" }, new[] { a.OutFile, b.OutFile }.Select(Path.GetFileName).OrderBy(n => n));
            Assert.NotEqual(a.TempPath, b.TempPath);
            Assert.Equal(clip, File.ReadAllBytes(a.OutFile));
            Assert.Equal(clip, File.ReadAllBytes(b.OutFile));
            Assert.Equal("kept", File.ReadAllText(Path.Combine(outDir, "Same.mp4")));
            // ExistPaths is a static map of reserved output paths shared by all downloaders.
            // Delete(true) removes both the file and its reservation.
            Assert.True(VideoDownloader.ExistPaths.ContainsKey(a.OutFile));

            a.Delete(true);
            Assert.False(File.Exists(a.OutFile));
            Assert.False(VideoDownloader.ExistPaths.ContainsKey(a.OutFile));
        }

        [Fact]
        public void ASavedTaskComesBackWithItsStateAndPathsReserved()
        {
            site.Add("/saved.mp4", clip, "video/mp4");
            var d = Active("Saved Clip", "saved.mp4");
            d.Start();
            WaitFor(() => !d.IsRunning, "end");
            var element = d.ToXml();
            // Clearing the static reservations first shows that FromXml reserves the restored
            // OutFile itself.
            VideoDownloader.ExistPaths.Clear();

            var back = VideoDownloader.FromXml(element, null);

            Assert.IsType<VideoDownloaderActive>(back);
            Assert.Equal(Status.Done, back.Status);
            Assert.Equal(d.Url, back.Url);
            Assert.Equal(d.FileName, back.FileName);
            Assert.Equal(d.OutFile, back.OutFile);
            Assert.Equal(d.Size, back.Size);
            Assert.Equal(d.Quality, back.Quality);
            Assert.Equal(d.Duration, back.Duration);
            // CompleteTime is compared through ToString, so only the precision its default string
            // form shows is checked.
            Assert.Equal(d.CompleteTime.ToString(), back.CompleteTime.ToString());
            Assert.True(VideoDownloader.ExistPaths.ContainsKey(d.OutFile));

            // The Done attribute decides the restored status: -1 gives Failed and 0 gives Stopped.
            // A missing Active.Url makes FromXml return null.
            element.SetAttributeValue("Done", "-1");
            Assert.Equal(Status.Failed, VideoDownloader.FromXml(element, null).Status);
            element.SetAttributeValue("Done", "0");
            Assert.Equal(Status.Stopped, VideoDownloader.FromXml(element, null).Status);
            element.SetAttributeValue("Active.Url", null);
            Assert.Null(VideoDownloader.FromXml(element, null));
        }

        [Fact]
        public void ConcatVideosJoinsMoreThanFortySegmentsInGroupsWithoutLosingOne()
        {
            var segDir = Path.Combine(site.Dir, "seg");
            Directory.CreateDirectory(segDir);
            // Cutting 8.2 s every 0.2 s yields 41 .ts files. -g 5 at 25 fps places a keyframe
            // every 0.2 s, so each cut lands on one.
            using (var p = Process.Start(new ProcessStartInfo("ffmpeg", "-v error -y -f lavfi -i testsrc=size=160x120:rate=25 -t 8.2 -c:v libx264 -pix_fmt yuv420p -g 5 -f segment -segment_time 0.2 \"" + Path.Combine(segDir, "s%03d.ts") + "\"") { UseShellExecute = false }))
                p.WaitForExit();
            var segments = Directory.GetFiles(segDir, "*.ts").OrderBy(f => f).ToArray();
            // 41 is one more than a group of 40, so the last group holds a single segment.
            Assert.Equal(41, segments.Length);
            var output = Path.Combine(site.Dir, "joined.ts");

            Assert.True(VideoFileHelper.ConcatVideos(output, segments));

            using (var p = Process.Start(new ProcessStartInfo("ffprobe", "-v error -show_entries format=duration -of csv=p=0 \"" + output + "\"") { UseShellExecute = false, RedirectStandardOutput = true }))
            {
                var duration = double.Parse(p.StandardOutput.ReadToEnd().Trim(), System.Globalization.CultureInfo.InvariantCulture);
                // The joined duration must match the 8.2 s source within a small margin, proving
                // no segment was dropped between groups.
                Assert.InRange(duration, 8.0, 8.5);
            }

            // A missing segment fails the join instead of leaving a gap in it.
            File.Delete(segments[3]);
            Assert.False(VideoFileHelper.ConcatVideos(Path.Combine(site.Dir, "gap.ts"), segments));
        }
    }
}
