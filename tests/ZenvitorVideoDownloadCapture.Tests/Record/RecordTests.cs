/*
 * Drives the running program, held by the class-wide ProgramSession, to record the X display.
 * Recording is started from the Record page buttons, the tray menu and hotkeys typed with xdotool,
 * and each mp4 written is checked with ffprobe. ByNameOrderer runs the tests by name, so the Job
 * tests come before the Rule tests. Helpers reach private fields and methods of the form and page
 * by reflection and run them on the UI thread through p.Ui. Recordings go to one temporary folder,
 * and each test counts its files before and after recording.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.Drawing;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using Newtonsoft.Json.Linq;
using Xunit;
using Zenvitor.Tests.Start;
using Zenvitor.Utils.Record;
using Zenvitor.Utils.ScreenRecorder;
using Zenvitor.VideoDownloadCapture;
using Zenvitor.VideoDownloadCapture.Controls;
using Zenvitor.VideoDownloadCapture.Recording;

namespace Zenvitor.Tests.Record
{
    /// <summary>
    /// Recording the X display through the running program: the Record page, the tray menu, the
    /// hotkeys (keys typed with xdotool), and the rules they rest on.
    /// </summary>
    [TestCaseOrderer("Zenvitor.Tests.Start.ByNameOrderer", "ZenvitorVideoDownloadCapture.Tests")]
    public class RecordTests : IClassFixture<ProgramSession>
    {
        /// <summary>
        /// Static, so every per-test instance writes to and counts the same folder.
        /// </summary>
        private static readonly string OutDir = Path.Combine(Path.GetTempPath(), "vdc-rec-" + Guid.NewGuid().ToString("N"));
        /// <summary>
        /// The program's English strings, so menu texts are compared with what the program shows,
        /// not with copies.
        /// </summary>
        private static readonly JObject English = JObject.Parse(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Lang", "English.json")));
        private readonly ProgramSession p;

        public RecordTests(ProgramSession session)
        {
            p = session;
            // The trial windows of the start are answered before the page is used.
            ProgramSession.Wait(() => p.Count("LimitedWindow") >= 2, "trial windows");
            // Set on each construction, before any recording, so files land in OutDir.
            RecorderConfig.OutputFolder = OutDir;
            p.Ui(() => p.Field<MainTabTile>("tileRecord").IsSelected = true);
        }

        private static string Text(string key) { return (string)English[key]; }

        private RecordTabPage Page { get { return p.Field<RecordTabPage>("recordTabPage"); } }

        private T PageField<T>(string name)
        {
            // Looks up a private instance field and reads it on the UI thread.
            var field = typeof(RecordTabPage).GetField(name, BindingFlags.Instance | BindingFlags.NonPublic);
            return p.Ui(() => (T)field.GetValue(Page));
        }

        /// <summary>
        /// Clicks a page button once no trial window holds the main window.
        /// </summary>
        private void Click(string button)
        {
            // A trial window disables the main form, and a click made then would be lost.
            ProgramSession.Wait(() => p.Ui(() => p.Form.Enabled), "main window free");
            p.Ui(() => PageField<Button>(button).PerformClick());
        }

        /// <summary>
        /// Opens the tray menu (its Opening handler) and clicks the item once the recorder's events
        /// have enabled it.
        /// </summary>
        private void TrayClick(string item)
        {
            // Waits until the recorder's events have enabled the item, then runs the Opening
            // handler so the item's state is as on a real open.
            ProgramSession.Wait(() => p.Ui(() => p.Field<ToolStripItem>(item).Enabled), item + " enabled");
            Call("notifyIconMenu_Opening", null, new CancelEventArgs());
            p.Ui(() => p.Field<ToolStripMenuItem>(item).PerformClick());
        }

        private object Call(string method, params object[] args)
        {
            // Invokes a private method of VDCMainForm on the UI thread, with the session's form as
            // the target.
            return p.Ui(() => typeof(VDCMainForm).GetMethod(method, BindingFlags.Instance | BindingFlags.NonPublic).Invoke(p.Form, args));
        }

        /// <summary>
        /// Opens the tray menu's logic (its Opening handler) and reads which recording items it shows.
        /// </summary>
        private bool[] TrayRecordingItems()
        {
            Call("notifyIconMenu_Opening", null, new CancelEventArgs());
            // Available tells whether each item shows when the menu opens; the order is pause,
            // stop, show toolbar, separator.
            return p.Ui(() => new[] { "tsmiPauseRec", "tsmiStopRec", "tsmiShowRecToolbar", "toolStripSeparator2" }
                .Select(n => p.Field<ToolStripItem>(n).Available).ToArray());
        }

        private string PauseItemText { get { return p.Ui(() => p.Field<ToolStripMenuItem>("tsmiPauseRec").Text); } }

        private Icon TrayIcon { get { return p.Ui(() => p.Field<NotifyIcon>("notifyIcon").Icon); } }

        private static string[] Recordings()
        {
            // An empty array before the folder exists keeps the counts at 0.
            return Directory.Exists(OutDir) ? Directory.GetFiles(OutDir, "*.mp4") : new string[0];
        }

        private static double Duration(string file)
        {
            // Prints the first video stream's codec name on one line, then the format duration on
            // the next.
            var psi = new ProcessStartInfo("ffprobe", "-v error -select_streams v:0 -show_entries stream=codec_name:format=duration -of csv=p=0 \"" + file + "\"")
            {
                UseShellExecute = false,
                RedirectStandardOutput = true
            };
            using (var ffprobe = Process.Start(psi))
            {
                var lines = ffprobe.StandardOutput.ReadToEnd().Split(new[] { '\n' }, StringSplitOptions.RemoveEmptyEntries);
                ffprobe.WaitForExit();
                Assert.Equal("h264", lines[0].Trim());
                // The invariant culture reads the '.' decimal point the same under any locale.
                return double.Parse(lines[1], CultureInfo.InvariantCulture);
            }
        }

        /// <summary>
        /// Waits for a new recording, checks it plays and is listed on the page.
        /// </summary>
        private void AssertNewRecording(int before)
        {
            ProgramSession.Wait(() => Recordings().Length > before, "recording written");
            // The newest file by write time is taken as the new recording.
            var file = Recordings().OrderByDescending(File.GetLastWriteTime).First();
            Assert.InRange(Duration(file), 0.5, 600);
            // The page's list shows the recording when an item's Tag holds its path.
            ProgramSession.Wait(() => p.Ui(() => PageField<ListView>("lvRecordings").Items.Cast<ListViewItem>().Any(i => (string)i.Tag == file)), "recording listed");
            // Once stopped, all four recording items are hidden and the tray icon goes back to the
            // app icon.
            Assert.Equal(new[] { false, false, false, false }, TrayRecordingItems());
            ProgramSession.Wait(() => TrayIcon == ResMgr.Table.AppIcon, "tray icon back");
        }

        /// <summary>
        /// The hotkey as xdotool names it, typed while the pointer is over the main window.
        /// </summary>
        private void Key(Keys key)
        {
            // Builds modifiers in the order ctrl, alt, shift, then the key code; Control|Shift|R
            // gives "ctrl+shift+R".
            var name = ((key & Keys.Control) != 0 ? "ctrl+" : "") + ((key & Keys.Alt) != 0 ? "alt+" : "") + ((key & Keys.Shift) != 0 ? "shift+" : "") + (key & Keys.KeyCode);
            // The pointer is moved to the centre of the recordings list and clicked, so the keys
            // go to the main window.
            var at = p.Ui(() =>
            {
                var list = PageField<ListView>("lvRecordings");
                return list.PointToScreen(new Point(list.Width / 2, list.Height / 2));
            });
            var psi = new ProcessStartInfo("xdotool", string.Format("mousemove {0} {1} click 1 key {2}", at.X, at.Y, name)) { UseShellExecute = false };
            using (var xdotool = Process.Start(psi))
                xdotool.WaitForExit();
        }

        [Fact]
        public void Job1_RecordPageStartPauseResumeStopWritesListedVideo()
        {
            int before = Recordings().Length;
            Click("btnStart");
            // Waits for the status and also for the tray item, which the recorder's events enable
            // later.
            ProgramSession.Wait(() => Rec.Status == enumRecStatus.Start && p.Ui(() => p.Field<ToolStripItem>("tsmiPauseRec").Enabled), "recording started");
            Assert.Equal(new[] { true, true, true, true }, TrayRecordingItems());
            Assert.Equal(Text("rec_record_Pause"), PauseItemText);

            // The tray icon blinks between the recording and the app icon.
            var seen = new HashSet<Icon>();
            // The Add is always true, so each poll only collects the current icon; the wait ends
            // once both icons have been seen.
            ProgramSession.Wait(() => (seen.Add(TrayIcon) || true) && seen.Contains(ResMgr.Table.RecordingIcon) && seen.Contains(ResMgr.Table.AppIcon), "tray icon blinking", 30);
            Thread.Sleep(500);

            Click("btnPause");
            ProgramSession.Wait(() => PauseItemText == Text("rec_record_Resume"), "pause item turns into resume");
            Assert.Equal(enumRecStatus.Pause, Rec.Status);
            Assert.Equal(new[] { true, true, true, true }, TrayRecordingItems());
            Assert.Same(ResMgr.Table.PausedIcon, TrayIcon);
            Thread.Sleep(500);
            // Still the paused icon after 500 ms, so it does not blink while paused.
            Assert.Same(ResMgr.Table.PausedIcon, TrayIcon);

            Click("btnPause");
            ProgramSession.Wait(() => PauseItemText == Text("rec_record_Pause"), "resume item turns into pause");
            // Records for a while after resuming, so the file has content from both runs.
            Thread.Sleep(800);

            Click("btnStop");
            AssertNewRecording(before);
        }

        [Fact]
        public void Job2_TrayMenuAndHotkeysRecord()
        {
            int before = Recordings().Length;
            Key(AppSettings.HotkeyRecStart);
            ProgramSession.Wait(() => Rec.Status == enumRecStatus.Start, "hotkey started recording");
            TrayClick("tsmiPauseRec");
            ProgramSession.Wait(() => PauseItemText == Text("rec_record_Resume"), "tray paused");
            Key(AppSettings.HotkeyRecPauseResume);
            ProgramSession.Wait(() => PauseItemText == Text("rec_record_Pause") && Rec.Status == enumRecStatus.Start, "hotkey resumed");

            // Finds the toolbar among open forms by its Name; it returns null if none exists.
            Func<Form> toolbar = () => p.Ui(() => Application.OpenForms.Cast<Form>().FirstOrDefault(f => f.Name == "RecordToolbar"));
            TrayClick("tsmiShowRecToolbar");
            ProgramSession.Wait(() => p.Count("RecordToolbar") == 1, "toolbar shown");
            // The session closes windows it has not seen before; closing the toolbar only hides it.
            ProgramSession.Wait(() => !p.Ui(() => toolbar().Visible), "toolbar hidden by close");
            Key(AppSettings.HotkeyRecToolbarShowHide);
            ProgramSession.Wait(() => p.Ui(() => toolbar().Visible), "hotkey shows toolbar");
            Key(AppSettings.HotkeyRecToolbarShowHide);
            ProgramSession.Wait(() => !p.Ui(() => toolbar().Visible), "hotkey hides toolbar");

            Key(AppSettings.HotkeyRecStop);
            AssertNewRecording(before);

            // A second recording from the hotkey; it counts against before + 1 because the first
            // file is already there.
            Key(AppSettings.HotkeyRecStart);
            ProgramSession.Wait(() => Rec.Status == enumRecStatus.Start, "hotkey started recording");
            Thread.Sleep(1000);
            TrayClick("tsmiStopRec");
            AssertNewRecording(before + 1);
        }

        [Fact]
        public void Job3_RecordingWithoutDisplayRaisesErrorAndItemsGoBack()
        {
            var errors = new List<enumErrorCode>();
            // Locked because onError may be raised from another thread.
            Action<string, enumErrorCode, string> onError = (id, code, message) => { lock (errors) errors.Add(code); };
            var display = Environment.GetEnvironmentVariable("DISPLAY");
            Rec.onError += onError;
            // With DISPLAY unset the recorder has no display; the finally block restores it even
            // if the wait fails.
            Environment.SetEnvironmentVariable("DISPLAY", null);
            try
            {
                Click("btnStart");
                ProgramSession.Wait(() => { lock (errors) return errors.Count > 0; }, "onError");
            }
            finally
            {
                Environment.SetEnvironmentVariable("DISPLAY", display);
                Rec.onError -= onError;
            }

            // Exactly one error is raised, and it is NoDisplay.
            Assert.Equal(new[] { enumErrorCode.NoDisplay }, errors.ToArray());
            Assert.Equal(enumRecStatus.Stop, Rec.Status);
            Assert.Equal(new[] { false, false, false, false }, TrayRecordingItems());
            Assert.False(p.Ui(() => p.Field<ToolStripItem>("tsmiPauseRec").Enabled));
            // After the error the page enables Start again, and its state label begins with the
            // error text.
            ProgramSession.Wait(() => p.Ui(() => PageField<Button>("btnStart").Enabled && PageField<Label>("lblState").Text.StartsWith(Text("rec_status_Error"))), "page shows the error");
        }

        [Fact]
        public void Rule1_RecordProcessorActsOnlyInFittingStates()
        {
            // Stopped: pause, resume, stop and the toolbar do nothing.
            p.Ui(() =>
            {
                RecordProcessor.PauseOrResume();
                RecordProcessor.PauseRecording();
                RecordProcessor.StopRecording();
                RecordProcessor.ShowToolbar(true);
                Call("tsmiPauseRec_Click", null, EventArgs.Empty);
            });
            Assert.Equal(enumRecStatus.Stop, Rec.Status);
            Assert.False(RecordProcessor.CanShowToolbar);
            Assert.DoesNotContain(Application.OpenForms.Cast<Form>(), f => f.Name == "RecordToolbar" && f.Visible);

            int starts = 0, before = Recordings().Length;
            Action<string> onStart = id => Interlocked.Increment(ref starts);
            Rec.onStart += onStart;
            try
            {
                // A second QuickRecord while the first is starting must not start another
                // recording; 500 ms later there is still only one onStart.
                p.Ui(() => RecordProcessor.QuickRecord());
                p.Ui(() => RecordProcessor.QuickRecord());
                ProgramSession.Wait(() => starts > 0, "started");
                Thread.Sleep(500);
                Assert.Equal(1, starts);
            }
            finally
            {
                Rec.onStart -= onStart;
            }

            // PauseOrResume and the tray's pause item follow Rec.Status both ways.
            p.Ui(() => RecordProcessor.PauseOrResume());
            Assert.Equal(enumRecStatus.Pause, Rec.Status);
            Assert.True(RecordProcessor.IsRecording);
            // The tray item resumes a paused recording, as PauseOrResume does.
            Call("tsmiPauseRec_Click", null, EventArgs.Empty);
            Assert.Equal(enumRecStatus.Start, Rec.Status);
            p.Ui(() => RecordProcessor.PauseOrResume());
            ProgramSession.Wait(() => PauseItemText == Text("rec_record_Resume"), "paused");

            // A recording stopped while paused is still written.
            p.Ui(() => RecordProcessor.StopRecording());
            Assert.False(RecordProcessor.IsRecording);
            AssertNewRecording(before);
        }

        [Fact]
        public void Rule2_TrayIconPausedOverridesTickParity()
        {
            // Writes the form's private tick counter; an odd count shows the recording icon and an
            // even one the app icon.
            Action<int> tick = n => p.Ui(() => typeof(VDCMainForm).GetField("notifyIconTimerTickCount", BindingFlags.Instance | BindingFlags.NonPublic).SetValue(p.Form, n));
            tick(1);
            Call("UpdateNotifyIcon");
            Assert.Same(ResMgr.Table.RecordingIcon, TrayIcon);
            tick(2);
            Call("UpdateNotifyIcon");
            Assert.Same(ResMgr.Table.AppIcon, TrayIcon);

            p.Ui(() => RecordProcessor.QuickRecord());
            ProgramSession.Wait(() => p.Ui(() => p.Field<ToolStripItem>("tsmiPauseRec").Enabled), "started");
            // Records for 1 s before pausing, so stopping still writes a file.
            Thread.Sleep(1000);
            int before = Recordings().Length;
            p.Ui(() => RecordProcessor.PauseRecording());
            tick(1);
            Call("UpdateNotifyIcon");
            // While paused the paused icon shows even on an odd tick.
            Assert.Same(ResMgr.Table.PausedIcon, TrayIcon);
            p.Ui(() => RecordProcessor.StopRecording());
            AssertNewRecording(before);
        }

        [Fact]
        public void Rule3_HotkeyClashPromptsToChangeKeys()
        {
            var stop = AppSettings.HotkeyRecStop;
            int prompts = p.Count("MessageBoxForm");
            // Giving Stop the same keys as Start makes a clash.
            AppSettings.HotkeyRecStop = AppSettings.HotkeyRecStart;
            try
            {
                // The session answers Yes: the user wants to choose other keys.
                Assert.True(p.Ui(() => VDCMainForm.UpdateHotkeys()));
                Assert.Equal(prompts + 1, p.Count("MessageBoxForm"));
            }
            finally
            {
                AppSettings.HotkeyRecStop = stop;
            }
            // With the keys restored there is no clash: it returns false and shows no new prompt.
            Assert.False(p.Ui(() => VDCMainForm.UpdateHotkeys()));
            Assert.Equal(prompts + 1, p.Count("MessageBoxForm"));
        }
    }
}
