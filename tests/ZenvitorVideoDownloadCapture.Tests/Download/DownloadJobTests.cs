/*
 * Runs the whole download path against a local web site. The fixture starts the site and one
 * program session and sets the output folder. The tests paste page addresses into the download
 * tab, watch the grid and the downloader objects on the session's UI thread, and check the files
 * on disk with ffprobe. Before each job the trial counter, output type and after-download task are
 * set through AppSettings, and changed values are put back afterwards. Job6 ends the program, and
 * Job7 starts a second session on the same data folder to check that the list comes back. The
 * fixture disposes both sessions, the site and the VsffmpegInProgramFolder instance.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using Newtonsoft.Json.Linq;
using Xunit;
using Zenvitor.Tests.Start;
using Zenvitor.VideoDownloadCapture;
using Zenvitor.VideoDownloadCapture.Controls;
using Zenvitor.VideoDownloadCapture.Download;
using Status = Zenvitor.VideoDownloadCapture.Download.VideoDownloader.DownloadStatus;

namespace Zenvitor.Tests.Download
{
    /// <summary>The program and a local site with video pages; the jobs follow one run and a restart.</summary>
    public sealed class DownloadJobFixture : IDisposable
    {
        public readonly LocalSite Site = new LocalSite();
        public ProgramSession P = new ProgramSession();
        /// <summary>
        /// Stays null until Job7 starts the second session.
        /// </summary>
        public ProgramSession Restarted;
        public readonly string OutDir;

        /// <summary>
        /// Created with the fixture and disposed with it.
        /// </summary>
        private readonly VsffmpegInProgramFolder helper = new VsffmpegInProgramFolder();

        public DownloadJobFixture()
        {
            // The output folder lies inside the local site's folder.
            OutDir = Path.Combine(Site.Dir, "out");
            // Field initializers have already started the site and the program by now, so the
            // folder is set after the program has started.
            AppSettings.DownloadOutputDir = OutDir;
            // The trial windows of the start (CheckLicense and the delayed WarnTrial) come first.
            ProgramSession.Wait(() => P.Count("LimitedWindow") >= 2, "trial windows at start");
        }

        public void Dispose()
        {
            P.Dispose();
            // Null when Job7 did not run.
            Restarted?.Dispose();
            Site.Dispose();
            helper.Dispose();
        }
    }

    [TestCaseOrderer("Zenvitor.Tests.Start.ByNameOrderer", "ZenvitorVideoDownloadCapture.Tests")]
    public class DownloadJobTests : IClassFixture<DownloadJobFixture>
    {
        /// <summary>
        /// Loaded once from the English texts beside the test binaries. Text reads from it, so the
        /// expected messages are always the English ones.
        /// </summary>
        private static readonly JObject English = JObject.Parse(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Lang", "English.json")));
        private readonly DownloadJobFixture f;
        private ProgramSession p { get { return f.P; } }
        private LocalSite site { get { return f.Site; } }

        public DownloadJobTests(DownloadJobFixture fixture)
        {
            f = fixture;
        }

        private static string Text(string key) { return (string)English[key]; }
        private DownloadTabPage Page { get { return p.Field<DownloadTabPage>("downloadTabPage"); } }
        /// <summary>
        /// Takes the first control with that name anywhere on the download tab.
        /// </summary>
        private T Find<T>(string name) where T : Control { return p.Ui(() => (T)Page.Controls.Find(name, true)[0]); }
        /// <summary>
        /// A snapshot taken on the UI thread, so the test can enumerate it freely.
        /// </summary>
        private VideoDownloader[] Downloaders { get { return p.Ui(() => Page.Downloaders.ToArray()); } }
        private string Message { get { return p.Ui(() => Find<Label>("lblMessage").Text); } }

        private void Paste(string url)
        {
            // Text and click run in one UI call, so the message and the list are up to date when
            // Paste returns.
            p.Ui(() =>
            {
                Find<TextBox>("txtUrl").Text = url;
                ProgramSession.Click(Find<Button>("btnDownload"));
            });
        }

        /// <summary>The trial counter of a fresh settings file: WarnTrial4 lets the next download through.</summary>
        private static void FreshTrial()
        {
            AppSettings.DownloadCompletedConcurrencyCus = 0;
        }

        private static void WaitEnd(VideoDownloader d)
        {
            // A download has ended once it is no longer running and its status has left None. The
            // wait allows up to 120 seconds.
            ProgramSession.Wait(() => !d.IsRunning && d.Status != Status.None, "download end", 120);
        }

        private string Cell(VideoDownloader d, int column)
        {
            // Finds the grid row whose Tag is the downloader. The tests read column 0 for the file
            // name, column 2 for progress and column 4 for status.
            return p.Ui(() => (string)Find<DataGridView>("gridDownloads").Rows.Cast<DataGridViewRow>().First(r => r.Tag == d).Cells[column].Value);
        }

        private static string Streams(string file)
        {
            // Prints one line per stream. The asserts expect the codec name then the type, joined
            // with ";", for example "h264,video;aac,audio".
            using (var pr = Process.Start(new ProcessStartInfo("ffprobe", "-v error -show_entries stream=codec_type,codec_name -of csv=p=0 \"" + file + "\"") { UseShellExecute = false, RedirectStandardOutput = true }))
                return string.Join(";", pr.StandardOutput.ReadToEnd().Split(new[] { '\n' }, StringSplitOptions.RemoveEmptyEntries).Select(s => s.Trim()));
        }

        [Fact]
        public void Job1_PastedAddressShowsProgressAndEndsDoneInOutputFolderUnderPageTitle()
        {
            FreshTrial();
            // clip holds the bytes that site.Media returns for these arguments, and the output
            // file has to match them byte for byte.
            var clip = site.Media("one.mp4", "-f lavfi -i testsrc=size=640x360:rate=25 -t 8 -c:v libx264 -pix_fmt yuv420p");
            site.Add("/one.mp4", clip, "video/mp4", 250);
            var url = site.AddPage("/one.html", "Job One", "one.mp4");

            // An empty input and an invalid input each show their own message and add no
            // downloader.
            Paste("");
            Assert.Equal(Text("dl_url_empty"), Message);
            Paste("not an address");
            Assert.Equal(Text("dl_url_invalid"), Message);
            Assert.Empty(Downloaders);

            // A valid paste shows exactly one more trial window.
            int trialWindows = p.Count("LimitedWindow");
            Paste(url);
            Assert.Equal(trialWindows + 1, p.Count("LimitedWindow"));
            var d = Assert.Single(Downloaders);
            // Progress must be seen mid-way, at neither 0.0% nor 100.0%, while the status is
            // Downloading. The wait allows up to 90 seconds.
            ProgramSession.Wait(() => Cell(d, 4) == Text("dl_status_Downloading") && Cell(d, 2) != "0.0%" && Cell(d, 2) != "100.0%", "progress shown", 90);
            WaitEnd(d);

            Assert.Equal(Status.Done, d.Status);
            // The file is named after the page title, with the video's extension.
            Assert.Equal(clip, File.ReadAllBytes(Path.Combine(f.OutDir, "Job One.mp4")));
            ProgramSession.Wait(() => Cell(d, 4) == Text("dl_status_Done") && Cell(d, 0) == "Job One.mp4", "row done");
            // The counter that FreshTrial set to 0 reaches 1.
            ProgramSession.Wait(() => AppSettings.DownloadCompletedConcurrencyCus == 1, "counted");
        }

        [Fact]
        public void Job2_AudioOutputEndsAsMp3()
        {
            FreshTrial();
            site.Add("/two.mp4", site.Media("two.mp4", "-f lavfi -i testsrc=size=320x240:rate=25 -f lavfi -i sine=frequency=440 -t 4 -c:v libx264 -pix_fmt yuv420p -c:a aac -shortest"), "video/mp4");
            // Output type 1 asks for audio only.
            AppSettings.DownloadOutputType = 1;
            AppSettings.DownloadAudioFormat = "mp3";
            try
            {
                Paste(site.AddPage("/two.html", "Job Two", "two.mp4"));
                var d = Downloaders.First(x => x.Url.EndsWith("/two.html"));
                WaitEnd(d);

                Assert.Equal(Status.Done, d.Status);
                Assert.Equal(Path.Combine(f.OutDir, "Job Two.mp3"), d.OutFile);
                // The output holds a single mp3 audio stream.
                Assert.Equal("mp3,audio", Streams(d.OutFile));
                // No temporary files are left beside the result.
                Assert.Empty(Directory.GetFiles(f.OutDir, "Job Two.tmp.*"));
            }
            finally
            {
                // Puts back video output, even when an assertion fails.
                AppSettings.DownloadOutputType = 0;
            }
        }

        [Fact]
        public void Job3_StopResumeAndDeleteFromTheList()
        {
            FreshTrial();
            var clip = site.Media("three.mp4", "-f lavfi -i testsrc=size=640x360:rate=25 -t 8 -c:v libx264 -pix_fmt yuv420p");
            site.Add("/three.mp4", clip, "video/mp4", 150);
            // The site pauses while serving this file. Held is set when it pauses, and setting
            // Released lets it go on.
            site.HoldPath = "/three.mp4";
            Paste(site.AddPage("/three.html", "Job Three", "three.mp4"));
            var d = Downloaders.First(x => x.Url.EndsWith("/three.html"));
            // Selects only this downloader's row and then clicks the named button, so the button
            // acts on that row alone.
            Action<string> press = name => p.Ui(() =>
            {
                var grid = Find<DataGridView>("gridDownloads");
                grid.ClearSelection();
                grid.Rows.Cast<DataGridViewRow>().First(r => r.Tag == d).Selected = true;
                ProgramSession.Click(Find<Button>(name));
            });

            ProgramSession.Wait(() => site.Held.IsSet && d.Status == Status.Downloading, "downloading half-way", 90);
            press("btnStop");
            // The status must be Stopped as soon as the click returns.
            Assert.Equal(Status.Stopped, d.Status);
            ProgramSession.Wait(() => Cell(d, 4) == Text("dl_status_Stopped") && !d.IsRunning, "row stopped");
            // Lets the held response finish after the stop.
            site.Released.Set();

            press("btnResume");
            WaitEnd(d);
            Assert.Equal(Status.Done, d.Status);
            Assert.Equal(clip, File.ReadAllBytes(d.OutFile));
            // A request whose range starts at a non-zero byte shows that resume went on from where
            // it stopped rather than starting again.
            Assert.Contains(site.Ranges, r => System.Text.RegularExpressions.Regex.IsMatch(r, "^/three.mp4 bytes=[1-9]"));

            press("btnDelete");
            Assert.DoesNotContain(d, Downloaders);
            // Job1 and Job2 left two downloads in the list.
            Assert.Equal(2, Downloaders.Length);
        }

        [Fact]
        public void Job4_AnalyzeListsVideoAndAudioFormatsAndDownloadsThePick()
        {
            FreshTrial();
            site.Add("/v.mp4", site.Media("v.mp4", "-f lavfi -i testsrc=size=640x360:rate=25 -t 4 -c:v libx264 -pix_fmt yuv420p"), "video/mp4");
            site.Add("/a.m4a", site.Media("a.m4a", "-f lavfi -i sine=frequency=440 -t 4 -c:a aac"), "audio/mp4");
            // A static DASH manifest with one video and one audio representation, both served by
            // the local site.
            site.Add("/manifest.mpd", "<?xml version=\"1.0\"?><MPD xmlns=\"urn:mpeg:dash:schema:mpd:2011\" type=\"static\" mediaPresentationDuration=\"PT4S\" minBufferTime=\"PT2S\" profiles=\"urn:mpeg:dash:profile:isoff-on-demand:2011\"><Period>"
                + "<AdaptationSet mimeType=\"video/mp4\"><Representation id=\"v360\" codecs=\"avc1.64001e\" width=\"640\" height=\"360\" bandwidth=\"300000\"><BaseURL>" + site.Base + "v.mp4</BaseURL></Representation></AdaptationSet>"
                + "<AdaptationSet mimeType=\"audio/mp4\"><Representation id=\"a128\" codecs=\"mp4a.40.2\" bandwidth=\"128000\" audioSamplingRate=\"44100\"><BaseURL>" + site.Base + "a.m4a</BaseURL></Representation></AdaptationSet>"
                + "</Period></MPD>");
            // The watch page embeds the manifest in a video tag.
            site.Add("/watch", "<html><head><title>Job Four</title></head><body><video controls src=\"" + site.Base + "manifest.mpd\"></video></body></html>");
            // The page's host holds youtube.com; yt-dlp reaches it through the proxy variable.
            const string url = "http://www.youtube.com.localtest/watch";
            var oldProxy = Environment.GetEnvironmentVariable("http_proxy");
            // Every plain-HTTP request from yt-dlp goes to the local site.
            Environment.SetEnvironmentVariable("http_proxy", site.Base.TrimEnd('/'));
            // Keep matches only the analyze window while it is open and is cleared in finally.
            p.Keep = w => w is VideoAnalyzeForm;
            try
            {
                // The analyze window is modal, so the button is clicked by posting.
                p.Form.BeginInvoke((MethodInvoker)(() => ProgramSession.Click(Find<Button>("btnAnalyze"))));
                VideoAnalyzeForm form = null;
                ProgramSession.Wait(() => (form = p.Ui(() => Application.OpenForms.OfType<VideoAnalyzeForm>().FirstOrDefault(x => x.Visible))) != null, "analyze dialog");
                // Reflection helpers for the window's private fields and for its handlers, which
                // take (sender, EventArgs).
                Func<string, object> field = name => typeof(VideoAnalyzeForm).GetField(name, BindingFlags.Instance | BindingFlags.NonPublic).GetValue(form);
                Action<string> call = name => typeof(VideoAnalyzeForm).GetMethod(name, BindingFlags.Instance | BindingFlags.NonPublic).Invoke(form, new object[] { null, EventArgs.Empty });
                var video = (DataGridView)field("dgvVideo");
                var audio = (DataGridView)field("dgvAudio");
                p.Ui(() =>
                {
                    ((TextBox)field("txtText")).Text = url;
                    call("btnAnalyze_RegionClick");
                    // Editing the address while it is read does not start a second reading.
                    ((TextBox)field("txtText")).Text = url + "?t=1";
                    // The analyze button must stay disabled while the address is being read.
                    Assert.False(((Control)field("btnAnalyze")).Enabled);
                });
                // Waits up to 90 seconds until one video row and one audio row are listed.
                ProgramSession.Wait(() => p.Ui(() => video.Rows.Count + audio.Rows.Count == 2), "formats listed", 90);

                p.Ui(() =>
                {
                    Assert.Contains("640x360", (string)video.Rows[0].Cells[1].Value);
                    Assert.Equal("128", audio.Rows[0].Cells[1].Value);
                    video.Rows[0].Selected = true;
                    audio.Rows[0].Selected = true;
                    // OK hands the two selected formats on as a new download.
                    call("btnOK_Click");
                });
            }
            finally
            {
                p.Keep = null;
                Environment.SetEnvironmentVariable("http_proxy", oldProxy);
            }
            // The new download is found by the address that was analysed.
            ProgramSession.Wait(() => Downloaders.Any(x => x.Url == url), "analyzed task listed");
            var d = Downloaders.First(x => x.Url == url);
            WaitEnd(d);

            Assert.Equal(Status.Done, d.Status);
            // yt-dlp names the page's one video "<title> (1)".
            Assert.Equal(Path.Combine(f.OutDir, "Job Four (1).mp4"), d.OutFile);
            // The result holds the chosen video and audio streams together.
            Assert.Equal("h264,video;aac,audio", Streams(d.OutFile));
        }

        [Fact]
        public void Job5_TrialLetsTwoDownloadsThroughThenRefusesTheNext()
        {
            FreshTrial();
            site.Add("/five.mp4", site.Media("five.mp4", "-f lavfi -i testsrc=size=160x120:rate=25 -t 2 -c:v libx264 -pix_fmt yuv420p"), "video/mp4");
            // The total completed counter, read before the two downloads.
            int completed = AppSettings.DownloadCompletedConcurrency;
            // Each download shows one more trial window, ends Done, and raises the trial counter
            // to i.
            for (int i = 1; i <= 2; i++)
            {
                int windows = p.Count("LimitedWindow");
                Paste(site.AddPage("/five" + i + ".html", "Job Five " + i, "five.mp4"));
                Assert.Equal(windows + 1, p.Count("LimitedWindow"));
                var d = Downloaders.First(x => x.Url.EndsWith("/five" + i + ".html"));
                WaitEnd(d);
                Assert.Equal(Status.Done, d.Status);
                ProgramSession.Wait(() => AppSettings.DownloadCompletedConcurrencyCus == i, "counted");
            }
            // The total counter also grows by two.
            Assert.Equal(completed + 2, AppSettings.DownloadCompletedConcurrency);

            // The third paste still shows a trial window but adds no downloader, and shows the
            // refusal message instead.
            int before = Downloaders.Length, trial = p.Count("LimitedWindow");
            Paste(site.AddPage("/five3.html", "Job Five 3", "five.mp4"));
            Assert.Equal(trial + 1, p.Count("LimitedWindow"));
            Assert.Equal(before, Downloaders.Length);
            Assert.Equal(Text("dl_trial_refused"), Message);
        }

        [Fact]
        public void Job6_AfterDownloadActionQuitCountsDownAndQuits()
        {
            FreshTrial();
            // Quit makes the program count down and quit after the download ends.
            AppSettings.DownloadFinishTask = (int)DownloadFinishTask.Quit;
            p.Keep = w => w is ScheduleTaskCountDownForm;
            try
            {
                // Reuses five.mp4, which Job5 put on the site.
                Paste(site.AddPage("/six.html", "Job Six", "five.mp4"));
                ProgramSession.Wait(() => p.Count("ScheduleTaskCountDownForm") == 1, "countdown", 90);
                // The download is already done when the countdown shows.
                Assert.True(Downloaders.First(x => x.Url.EndsWith("/six.html")).IsDone);
                var form = p.Ui(() => Application.OpenForms.OfType<ScheduleTaskCountDownForm>().Single());
                Assert.False(p.Exited);
                // secondsLeft is set to 2 by reflection so the quit comes quickly.
                p.Ui(() => typeof(ScheduleTaskCountDownForm).GetField("secondsLeft", BindingFlags.Instance | BindingFlags.NonPublic).SetValue(form, 2));
                // The program must quit within 30 seconds.
                ProgramSession.Wait(() => p.Exited, "program quits", 30);
            }
            finally
            {
                // Clears the task and saves, so the restart in Job7 does not read Quit from the
                // settings file.
                p.Keep = null;
                AppSettings.DownloadFinishTask = 0;
                AppSettings.Save();
            }
        }

        [Fact]
        public void Job7_RestartBringsBackTheListWithItsFinishedItems()
        {
            // Job6 has to have ended the first run.
            Assert.True(p.Exited);
            // ReuseDataDir is set only while the new session is built, so later sessions get their
            // own folder again.
            ProgramSession.ReuseDataDir = p.DataDir;
            try
            {
                f.Restarted = new ProgramSession();
            }
            finally
            {
                ProgramSession.ReuseDataDir = null;
            }
            var again = f.Restarted;
            var page = again.Field<DownloadTabPage>("downloadTabPage");
            var list = again.Ui(() => page.Downloaders.ToArray());

            // Newest first. Job Three is absent because Job3 deleted it from the list.
            Assert.Equal(new[] { "Job Six.mp4", "Job Five 2.mp4", "Job Five 1.mp4", "Job Four (1).mp4", "Job Two.mp3", "Job One.mp4" }, list.Select(d => d.FileName));
            Assert.All(list, d => Assert.Equal(Status.Done, d.Status));
            // The last, oldest entry still points into the output folder that the fixture set.
            Assert.Equal(Path.Combine(f.OutDir, "Job One.mp4"), list.Last().OutFile);
        }
    }
}
