/*
 * Drives one program run, from the shared ProgramSession fixture, through start, tiles, menus,
 * closing and exit. ByNameOrderer runs Job1 to Job6 in turn, and each test starts from where the
 * one before stopped. Job2 goes back to the download tile and Job5 shows the window again. Job6
 * ends the run, so it must sort last. Controls are read and changed through p.Ui on the program's
 * UI thread, and menu texts are compared with Lang/English.json beside the tests.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Newtonsoft.Json.Linq;
using Xunit;
using Zenvitor.VideoDownloadCapture;
using Zenvitor.VideoDownloadCapture.Controls;

namespace Zenvitor.Tests.Start
{
    /// <summary>
    /// One run of the program, start to exit; the tests follow it in name order.
    /// </summary>
    [TestCaseOrderer("Zenvitor.Tests.Start.ByNameOrderer", "ZenvitorVideoDownloadCapture.Tests")]
    public class StartJobTests : IClassFixture<ProgramSession>
    {
        private readonly ProgramSession p;
        /// <summary>
        /// Read once for the class. A key missing from the file makes Text return null, which then
        /// fails the comparison with the menu's text.
        /// </summary>
        private static readonly JObject English = JObject.Parse(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Lang", "English.json")));

        public StartJobTests(ProgramSession session)
        {
            p = session;
        }

        private static string Text(string key) { return (string)English[key]; }

        private MainTabTile Tile(string name) { return p.Field<MainTabTile>(name); }
        /// <summary>
        /// p.Field calls p.Ui again inside this p.Ui call; there it runs at once, because the
        /// thread is already the program's own.
        /// </summary>
        private bool PageShown(string name) { return p.Ui(() => p.Field<MainTabPage>(name).Visible); }

        [Fact]
        public void Job1_StartShowsCentredMainWindowTilesStatusBarTrayAndTrialWindows()
        {
            var bounds = p.Ui(() => p.Form.Bounds);
            var screen = p.Ui(() => Screen.FromControl(p.Form).WorkingArea);
            // The window counts as centred when its centre is within 20 px across and 40 px down
            // of the working area's centre: a 1000 px wide window at Left 460, on a 1920 px area
            // starting at 0, gives 460 + 500 - 960 = 0.
            Assert.InRange(bounds.Left + bounds.Width / 2 - (screen.Left + screen.Width / 2), -20, 20);
            Assert.InRange(bounds.Top + bounds.Height / 2 - (screen.Top + screen.Height / 2), -40, 40);
            Assert.Equal(App.Name, p.Ui(() => p.Form.Text));
            Assert.True(p.Ui(() => p.Form.ShowStoreButton));

            var tiles = new[] { "tileDownload", "tileDetecting", "tileLibrary", "tileRecord", "tileConvert" }.Select(Tile).ToArray();
            Assert.All(tiles, t => Assert.True(p.Ui(() => t.Visible)));
            Assert.Equal(new[] { true, false, false, false, false }, tiles.Select(t => p.Ui(() => t.IsSelected)));
            Assert.True(PageShown("downloadTabPage"));
            Assert.True(p.Ui(() => p.Field<DownloadStatusBar>("downloadStatusBar").Visible));
            Assert.True(p.Ui(() => p.Field<NotifyIcon>("notifyIcon").Visible));

            // CheckLicense at OnShown and the delayed WarnTrial each show the trial window.
            ProgramSession.Wait(() => p.Count("LimitedWindow") >= 2, "trial windows");
        }

        [Fact]
        public void Job2_TilesSwitchPages()
        {
            p.Ui(() => Tile("tileRecord").IsSelected = true);
            Assert.True(PageShown("recordTabPage"));
            Assert.False(PageShown("downloadTabPage"));
            Assert.True(p.Ui(() => p.Field<RecordStatusBar>("recordStatusBar").Visible));

            p.Ui(() => Tile("tileDownload").IsSelected = true);
            Assert.True(PageShown("downloadTabPage"));
            Assert.False(PageShown("recordTabPage"));
        }

        [Fact]
        public void Job3_DetectTileShowsTrialWindowInsteadOfPage()
        {
            // The count is read right after the call, with no Wait, so the trial window must
            // already be noted when the UI call comes back.
            int before = p.Count("LimitedWindow");
            p.Ui(() => Tile("tileDetecting").IsSelected = true);
            Assert.False(PageShown("detectTabPage"));
            Assert.Equal(before + 1, p.Count("LimitedWindow"));
        }

        [Fact]
        public void Job4_MainAndTrayMenusOpenWithTextsFromLanguageFile()
        {
            var main = p.Field<ContextMenuStrip>("mainMenu");
            // The menu button's handler is private and takes no arguments, so it is called by
            // reflection on the UI thread instead of through a click.
            p.Ui(() => typeof(VDCMainForm).GetMethod("OnMenuButtonClicked", System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.NonPublic).Invoke(p.Form, null));
            Assert.True(p.Ui(() => main.Visible));
            // Only available menu items count, so separators and hidden entries are left out. The
            // order must match the language keys below.
            var mainTexts = p.Ui(() => main.Items.OfType<ToolStripMenuItem>().Where(i => i.Available).Select(i => i.Text).ToList());
            Assert.Equal(new[] { Text("settings"), Text("language"), Text("tutorial"), Text("forum"), Text("help"), Text("check_updates"), Text("about") }, mainTexts);
            p.Ui(() => main.Close());

            var tray = p.Field<ContextMenuStrip>("notifyIconMenu");
            p.Ui(() => tray.Show(p.Form, Point.Empty));
            Assert.True(p.Ui(() => tray.Visible));
            var trayTexts = p.Ui(() => tray.Items.OfType<ToolStripMenuItem>().Where(i => i.Available).Select(i => i.Text).ToList());
            Assert.Equal(new[] { Text("show_main_window"), Text("settings"), Text("about"), Text("exit") }, trayTexts);
            p.Ui(() => tray.Close());
        }

        [Fact]
        public void Job5_ClosingAsksThenHidesToTray()
        {
            AppSettings.ConfirmOnClose = true;
            AppSettings.CloseToTray = true;
            int asked = p.Count("CloseActionForm");
            p.Ui(() => p.Form.Close());
            // On failure, the message lists every window noted in the run, to show what opened
            // instead.
            Assert.True(asked + 1 == p.Count("CloseActionForm"), string.Join(",", p.Opened));
            // With CloseToTray set, the answered dialog leaves the window hidden and the run still
            // going.
            Assert.False(p.Ui(() => p.Form.Visible));
            Assert.False(p.Exited);
            Assert.True(p.Ui(() => p.Field<NotifyIcon>("notifyIcon").Visible));

            p.Ui(VDCMainForm.ShowForm);
            Assert.True(p.Ui(() => p.Form.Visible));
        }

        [Fact]
        public void Job6_TrayExitQuitsAndSettingsAreReadBack()
        {
            // Set before the quit, cleared after it and then loaded back, so the last assertion
            // passes only if the value was in the settings saved during the quit.
            AppSettings.HotkeyRecStart = Keys.Alt | Keys.F2;
            p.Ui(() => p.Field<ToolStripMenuItemEx>("tsmiExit").PerformClick());
            // Ends the run; the fixture's Dispose then finds the UI thread ended and only joins
            // it.
            ProgramSession.Wait(() => p.Exited, "program exit");

            AppSettings.HotkeyRecStart = Keys.None;
            AppSettings.Load();
            Assert.Equal(Keys.Alt | Keys.F2, AppSettings.HotkeyRecStart);
        }
    }
}
