/*
 * Runs detection scenarios against the program in the shared ProgramSession. A local PageServer
 * provides pages; the tests type addresses on the Download page, send requests through the capture
 * proxy with curl or a raw socket, and read the download list and pages on the UI thread.
 * ProxyPort reads the port from this process's http_proxy variable. Job1 shows that variable being
 * handed to the browser; Job2 and Job3 use it without starting detection themselves, so they
 * depend on the name order that puts them after Job1. Each test gets its own server and output
 * folder setting, and Dispose puts the earlier folder back.
 */
using System;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Xunit;
using Zenvitor.Tests.Start;
using Zenvitor.Utils.VideoGrabber;
using Zenvitor.VideoDownloadCapture;
using Zenvitor.VideoDownloadCapture.Controls;
using Zenvitor.VideoDownloadCapture.Download;

namespace Zenvitor.Tests.Detect
{
    /// <summary>
    /// Detection in the default browser (the capture proxy), in the Detect page, and the Library
    /// page, in one program run.
    /// </summary>
    [TestCaseOrderer("Zenvitor.Tests.Start.ByNameOrderer", "ZenvitorVideoDownloadCapture.Tests")]
    public class DetectJobTests : IClassFixture<ProgramSession>, IDisposable
    {
        private readonly ProgramSession p;
        private readonly PageServer site = new PageServer();
        private readonly string page;
        /// <summary>
        /// Taken at construction, before the constructor changes it, so Dispose can restore the
        /// setting that was there before the test.
        /// </summary>
        private readonly string outputDir = AppSettings.DownloadOutputDir;

        public DetectJobTests(ProgramSession session)
        {
            p = session;
            page = site.Add("/novideo.html", "text/html", "<html><body><p>Nothing to watch here</p></body></html>");
            AppSettings.DownloadDetectProxyPort = 0;
            // Downloads go under the session's data folder, which Job5 then lists as the Library.
            AppSettings.DownloadOutputDir = Path.Combine(p.DataDir, "out");
        }

        private int ProxyPort
        {
            // Throws if http_proxy is unset, which is the case when detection has not started.
            get { return new Uri(Environment.GetEnvironmentVariable("http_proxy")).Port; }
        }

        private int ListCount
        {
            get { return p.Ui(() => VDCMainForm.Downloaders.Count); }
        }

        /// <summary>An address typed on the Download page and its Download button pressed.</summary>
        private void Type(string url)
        {
            var downloadPage = p.Field<DownloadTabPage>("downloadTabPage");
            p.Ui(() =>
            {
                downloadPage.Controls.Find("txtUrl", true)[0].Text = url;
                ProgramSession.Click((Button)downloadPage.Controls.Find("btnDownload", true)[0]);
            });
        }

        [Fact]
        public void Job1_FailedTypedDownloadOpensBrowserThroughProxyWhoseHttpsTunnelShowsCertificateTipOnce()
        {
            // With default-browser detection on, a failed typed download opens the browser; Job4
            // turns it off to use the Detect page instead.
            AppSettings.DownloadDefaultBrowerDetect = true;
            string path;
            // The fake opener writes its first argument and both proxy variables to a file; the
            // PATH it returns is restored in finally, so later launches use the real one.
            var opened = p.FakeXdgOpen("$1 $http_proxy $https_proxy", out path);
            try
            {
                Type(page);
                // 90 s, because the typed download has to fail before the browser is opened.
                ProgramSession.Wait(() => File.Exists(opened), "browser opened after the failed download", 90);
            }
            finally
            {
                Environment.SetEnvironmentVariable("PATH", path);
            }
            Assert.True(DownloadDetecter.Detecting);
            var proxy = "http://127.0.0.1:" + ProxyPort;
            // The browser gets the page address, with http_proxy and https_proxy both pointing at
            // the same local proxy.
            Assert.Equal(page + " " + proxy + " " + proxy, File.ReadAllText(opened).Trim());

            int tips = p.Count("MessageBoxForm");
            PageServer.Curl(ProxyPort, "https://127.0.0.1:" + site.Port + "/");
            // The first HTTPS tunnel through the proxy raises one certificate tip.
            ProgramSession.Wait(() => p.Count("MessageBoxForm") == tips + 1, "certificate tip");
            PageServer.Curl(ProxyPort, "https://127.0.0.1:" + site.Port + "/");
            // A second tunnel must not raise another; the pause gives a late message box time to
            // appear before the count is checked.
            System.Threading.Thread.Sleep(1000);
            Assert.Equal(tips + 1, p.Count("MessageBoxForm"));
        }

        [Fact]
        public void Job2_ProxyTakesOverYouTubeDropsRangeRequestsLetsPagesGo()
        {
            const string watch = "http://www.youtube.com/watch?v=local123456";
            // The extra feature=share parameter is dropped, so the list holds the watch address
            // without it.
            PageServer.Curl(ProxyPort, watch + "&feature=share");
            ProgramSession.Wait(() => p.Ui(() => VDCMainForm.UrlInDownloadingList(watch)), "taken-over address in the download list");

            int count = ListCount;
            Assert.Equal("200", PageServer.Curl(ProxyPort, page));
            // A googlevideo request with a range parameter is refused with 403 and adds nothing to
            // the list.
            Assert.Equal("403", PageServer.Curl(ProxyPort, "http://r1.googlevideo.com/videoplayback?id=1&range=0-99"));
            Assert.Equal(count, ListCount);
        }

        [Fact]
        public void Job3_HttpsMediaAnswerBecomesDetectedDownload()
        {
            site.StartTls();
            site.Add("/media/clip.mp4", "video/mp4", new byte[4096]);
            site.Add("/media/page.html", "text/html", "<html></html>");
            var clip = "https://127.0.0.1:" + site.TlsPort + "/media/clip.mp4";
            int count = ListCount;
            // The media path comes last: only the media answer is expected to add a download,
            // making the count exactly one more.
            Assert.Equal("HTTP/1.1 200 OK", PageServer.Get(ProxyPort, "https://127.0.0.1:" + site.TlsPort + "/media/page.html"));
            Assert.Equal("HTTP/1.1 200 OK", PageServer.Get(ProxyPort, clip));
            // The detected entry keeps the HTTPS address as it was requested.
            ProgramSession.Wait(() => p.Ui(() => VDCMainForm.UrlInDownloadingList(clip)), "detected download in the list");
            Assert.Equal(count + 1, ListCount);
        }

        [Fact]
        public void Job4_FailedTypedDownloadLoadsPageInDetectPageThenStopsAtTrialGate()
        {
            AppSettings.DownloadDefaultBrowerDetect = false;
            var other = site.Add("/novideo4.html", "text/html", "<html><body><p>Nothing to watch here either</p></body></html>");
            int trial = p.Count("LimitedWindow");
            Type(other);
            // The Detect page must hold exactly one DetectBrowser; Single throws otherwise.
            var browser = p.Ui(() => p.Field<DetectTabPage>("detectTabPage").Controls.OfType<DetectBrowser>().Single());
            ProgramSession.Wait(() => p.Ui(() => browser.PageText).Contains("Nothing to watch here either"), "page text in the Detect page", 90);
            Assert.Equal(other, p.Ui(() => browser.Url));
            // The trial window before the download, then the Detect page's gate.
            ProgramSession.Wait(() => p.Count("LimitedWindow") == trial + 2, "the Detect page's trial gate");
            // After the gate, the Detect page is no longer shown.
            Assert.False(p.Ui(() => p.Field<DetectTabPage>("detectTabPage").Visible));
        }

        [Fact]
        public void Job5_LibraryTileShowsFinishedDownloads()
        {
            var file = Path.Combine(AppSettings.DownloadOutputDir, "finished clip.mp4");
            Directory.CreateDirectory(AppSettings.DownloadOutputDir);
            File.WriteAllBytes(file, new byte[2048]);
            // The write time is set a minute ahead so that this file is the newest in the folder,
            // and the test expects it at the top of the list.
            File.SetLastWriteTime(file, DateTime.Now.AddMinutes(1));
            // Selecting the Library tile is what shows the Library page.
            p.Ui(() => p.Field<MainTabTile>("tileLibrary").IsSelected = true);
            var library = p.Field<LibraryTabPage>("libraryTabPage");
            Assert.True(p.Ui(() => library.Visible));
            var names = p.Ui(() => library.Controls.OfType<ListView>().Single().Items.Cast<ListViewItem>().Select(i => i.Text).ToArray());
            Assert.Equal("finished clip.mp4", names.First());
        }

        public void Dispose()
        {
            AppSettings.DownloadOutputDir = outputDir;
            site.Dispose();
        }
    }
}
