/*
 * Feeds VideoDownloaderPassive hand-made VideoDownloadStatus reports, the way the capture engine
 * would. It then checks the resulting sizes, progress and status, where the finished file ends up,
 * and how a task survives ToXml and FromXml. Each test gets a private temp folder holding temp and
 * out, and the constructor points the static AppSettings.DownloadOutputDir at out. Dispose
 * restores the previous value and deletes the folder. Media comes from tools.Ffmpeg, and Seconds
 * reads back durations to prove a join or conversion kept every part.
 */
using System;
using System.IO;
using System.Linq;
using Xunit;
using Zenvitor.Media.FFMpeg;
using Zenvitor.Net.Video;
using Zenvitor.VideoDownloadCapture;
using Zenvitor.VideoDownloadCapture.Download;

namespace Zenvitor.Tests.Download
{
    /// <summary>
    /// How VideoDownloaderPassive takes the engine's reports: sizes in MB, progress 0..1, HLS
    /// segments gathered and joined into a .ts output, a plain file moved into place, audio output.
    /// </summary>
    public class PassiveRuleTests : IDisposable
    {
        private readonly string dir = Path.Combine(Path.GetTempPath(), "zv-passive-" + Guid.NewGuid().ToString("N"));
        private readonly string outDir;
        /// <summary>
        /// Captured before the constructor changes the static setting, so Dispose can put it back
        /// for later tests.
        /// </summary>
        private readonly string oldOutDir = AppSettings.DownloadOutputDir;
        private readonly TedVimeoServer tools;

        public PassiveRuleTests()
        {
            tools = new TedVimeoServer();
            outDir = Path.Combine(dir, "out");
            Directory.CreateDirectory(Path.Combine(dir, "temp"));
            Directory.CreateDirectory(outDir); // as DownloadEnv does at start
            AppSettings.DownloadOutputDir = outDir;
            CommonClass.InitFFMpegDll(false);
        }

        /// <summary>
        /// engineFile is where the engine writes; OutFile and TempPath are the finished task's
        /// target and work folder.
        /// </summary>
        private VideoDownloaderPassive Passive(enumProtocolType type, string engineFile, string fileName)
        {
            var info = new VideoDownloadInformation { Url = "http://127.0.0.1/page", RealUrl = "http://127.0.0.1/media", OutFile = engineFile, VideoType = type };
            return new VideoDownloaderPassive(info)
            {
                FileName = fileName,
                OutFile = Path.Combine(outDir, fileName),
                TempPath = Path.Combine(dir, "temp"),
            };
        }

        /// <summary>
        /// mb is in megabytes. files, when given, is a '?'-joined list of segment paths, as the
        /// reports carry them.
        /// </summary>
        private static VideoDownloadStatus Report(VideoDownloadStatus.DownloadStatus status, double mb = 0, double progress = 0, string files = null)
        {
            return new VideoDownloadStatus { Status = status, Url = "http://127.0.0.1/media", Size = mb, Progress = progress, OutFile = files };
        }

        /// <summary>
        /// CheckInputMedia must return 0 for a readable file; duration is divided by a million,
        /// e.g. 8200000 gives 8.2 seconds.
        /// </summary>
        private static double Seconds(string file)
        {
            var task = new ConvertTask { in_file = file };
            Assert.Equal(0, CommonClass.CheckInputMedia(task));
            return task.duration / 1000000.0;
        }

        [Fact]
        public void ReportsGiveBytesAndFractionAndBadValuesKeepTheLastGood()
        {
            var p = Passive(enumProtocolType.Common, Path.Combine(dir, "temp", "clip.mp4"), "clip.mp4");
            // IsMyUrl matches either the page Url or RealUrl, ignoring case, and no other address.
            Assert.True(p.IsMyUrl("http://127.0.0.1/page") && p.IsMyUrl("HTTP://127.0.0.1/MEDIA") && !p.IsMyUrl("http://127.0.0.1/other"));
            p.UpdateDownloadStatus(Report(VideoDownloadStatus.DownloadStatus.Downloading, 1.5, 0.25));
            // 1.5 MB is converted as 1.5 × 1024 × 1024 = 1572864 bytes.
            Assert.Equal(1572864, p.Size);
            Assert.Equal(0.25, p.Progress);
            Assert.Equal(VideoDownloader.DownloadStatus.Downloading, p.Status);
            // A change of status always passes the 400 ms throttle; NaN and 0 keep the old values.
            p.UpdateDownloadStatus(Report(VideoDownloadStatus.DownloadStatus.Stopping, 0, double.NaN));
            Assert.Equal(1572864, p.Size);
            Assert.Equal(0.25, p.Progress);
            p.UpdateDownloadStatus(Report(VideoDownloadStatus.DownloadStatus.Fail));
            Assert.Equal(VideoDownloader.DownloadStatus.Failed, p.Status);
            // After a failure, Speed reads -1.
            Assert.Equal(-1, p.Speed);
        }

        [Fact]
        public void PlainFileIsMovedToTheOutputWhenDone()
        {
            var engineFile = Path.Combine(dir, "temp", "clip.mp4");
            tools.Ffmpeg("-f lavfi -i testsrc=size=160x120:rate=10:duration=1 -c:v libx264 -pix_fmt yuv420p \"" + engineFile + "\"");
            var p = Passive(enumProtocolType.Common, engineFile, "clip.mp4");
            // The 0.01 MB report does not last: Size ends as the moved file's real length.
            p.UpdateDownloadStatus(Report(VideoDownloadStatus.DownloadStatus.Done, 0.01, 1));
            Assert.Equal(VideoDownloader.DownloadStatus.Done, p.Status);
            Assert.True(File.Exists(Path.Combine(outDir, "clip.mp4")));
            // The engine's file is moved, not copied, so nothing is left in temp.
            Assert.False(File.Exists(engineFile));
            Assert.Equal(new FileInfo(p.OutFile).Length, p.Size);
        }

        [Fact]
        public void HlsSegmentsAreGatheredOnceAndJoinedIntoTsOutputAllOf41()
        {
            // 41 segments: more than one group of 40, so the last group holds one file.
            tools.Ffmpeg("-f lavfi -i testsrc=size=160x120:rate=10:duration=8.2 -c:v libx264 -g 2 -pix_fmt yuv420p -f segment -segment_time 0.2 -reset_timestamps 0 seg%03d.ts");
            // Names seg000.ts to seg040.ts, the files the segment muxer wrote into tools.Dir. -g 2
            // at 10 fps puts a keyframe every 0.2 s, so each cut yields a segment.
            var segments = Enumerable.Range(0, 41).Select(i => Path.Combine(tools.Dir, string.Format("seg{0:000}.ts", i))).ToArray();
            Assert.All(segments, s => Assert.True(File.Exists(s)));
            var p = Passive(enumProtocolType.M3U8, Path.Combine(dir, "temp", "live.m3u8"), "live.mp4");
            // The lists may repeat earlier files: each is taken once, in the order first seen.
            p.UpdateDownloadStatus(Report(VideoDownloadStatus.DownloadStatus.Downloading, 0.1, 0, string.Join("?", segments.Take(20))));
            // The second report repeats the first 20 and adds 21 more, and the Done report repeats
            // all 41; none may be appended twice.
            p.UpdateDownloadStatus(Report(VideoDownloadStatus.DownloadStatus.Downloading, 0.2, 0, string.Join("?", segments)));
            p.UpdateDownloadStatus(Report(VideoDownloadStatus.DownloadStatus.Done, 0.2, 1, string.Join("?", segments)));

            Assert.Equal(VideoDownloader.DownloadStatus.Done, p.Status);
            // A joined HLS output takes the .ts extension, so live.mp4 becomes live.ts in both
            // FileName and OutFile.
            Assert.Equal("live.ts", p.FileName);
            Assert.Equal(Path.Combine(outDir, "live.ts"), p.OutFile);
            Assert.Equal(1.0, p.Progress);
            // 8.1 to 8.4 s fits only if all 41 segments of 0.2 s are in the join; losing one would
            // give about 8.0 s.
            Assert.InRange(Seconds(p.OutFile), 8.1, 8.4);
            // Finishing removes the whole temp folder.
            Assert.False(Directory.Exists(Path.Combine(dir, "temp")));
        }

        [Theory]
        [InlineData("tone.mp3", "-f lavfi -i sine=frequency=440:duration=1 -c:a libmp3lame")]
        [InlineData("talk.mp4", "-f lavfi -i testsrc=size=160x120:rate=10:duration=1 -f lavfi -i sine=duration=1 -c:v libx264 -pix_fmt yuv420p -c:a aac")]
        public void AudioOutputEndsDoneAsMp3WhetherMovedOrConverted(string name, string make)
        {
            var engineFile = Path.Combine(dir, "temp", name);
            tools.Ffmpeg(make + " \"" + engineFile + "\"");
            // An HLS job that left one file and no segments ends through the same path as a plain one.
            var p = Passive(enumProtocolType.M3U8, engineFile, name);
            // With OutputAsAudio, the mp3 input and the mp4 input must both end as an .mp3 file in
            // out.
            p.OutputAsAudio = true;
            p.UpdateDownloadStatus(Report(VideoDownloadStatus.DownloadStatus.Done, 0.01, 1));
            Assert.Equal(VideoDownloader.DownloadStatus.Done, p.Status);
            Assert.Equal(Path.Combine(outDir, Path.ChangeExtension(name, ".mp3")), p.OutFile);
            Assert.InRange(Seconds(p.OutFile), 0.9, 1.2);
            // A single file in out means no mp4 is left beside the mp3.
            Assert.Single(Directory.GetFiles(outDir));
        }

        [Fact]
        public void SavedTaskComesBackWithItsEngineJob()
        {
            // Size and Request travel with the task through saving; Request is checked through its
            // saved attribute below.
            var info = new VideoDownloadInformation { Url = "http://127.0.0.1/page", RealUrl = "http://127.0.0.1/media.mp4", OutFile = Path.Combine(dir, "temp", "media.mp4"), VideoType = enumProtocolType.M3U8, Size = 2.5, Request = "GET /media.mp4 HTTP/1.1\nHost: 127.0.0.1" };
            // Progress 0.5 is restored as it was, while the restored status is Stopped.
            var p = new VideoDownloaderPassive(info) { FileName = "media.mp4", OutFile = Path.Combine(outDir, "media.mp4"), TempPath = Path.Combine(dir, "temp"), Progress = 0.5 };
            var back = Assert.IsType<VideoDownloaderPassive>(VideoDownloader.FromXml(p.ToXml(), null));
            Assert.Equal(enumProtocolType.M3U8, back.VideoType);
            Assert.Equal("http://127.0.0.1/media.mp4", back.RealUrl);
            Assert.True(back.IsMyUrl("http://127.0.0.1/media.mp4"));
            Assert.Equal(p.OutFile, back.OutFile);
            Assert.Equal(p.TempPath, back.TempPath);
            Assert.Equal(0.5, back.Progress);
            Assert.Equal(VideoDownloader.DownloadStatus.Stopped, back.Status);
            // Passive.Request and Passive.OutFile must save the same after the round trip, so a
            // restored task writes the same engine job data.
            Assert.Equal(p.ToXml().Attribute("Passive.Request").Value, back.ToXml().Attribute("Passive.Request").Value);
            Assert.Equal(p.ToXml().Attribute("Passive.OutFile").Value, back.ToXml().Attribute("Passive.OutFile").Value);
        }

        [Fact]
        public void TaskWithoutPageAddressIsMadeAndComesBack()
        {
            // An empty page Url still yields a task that restores and recognises its media
            // address.
            var info = new VideoDownloadInformation { Url = "", RealUrl = "http://127.0.0.1/media.mp4", OutFile = Path.Combine(dir, "temp", "media.mp4"), VideoType = enumProtocolType.Common };
            var back = Assert.IsType<VideoDownloaderPassive>(VideoDownloader.FromXml(new VideoDownloaderPassive(info).ToXml(), null));
            Assert.True(back.IsMyUrl("http://127.0.0.1/media.mp4"));
        }

        public void Dispose()
        {
            AppSettings.DownloadOutputDir = oldOutDir;
            tools.Dispose();
            // Deletion errors are ignored so that Dispose does not throw.
            try { Directory.Delete(dir, true); } catch { }
        }
    }
}
