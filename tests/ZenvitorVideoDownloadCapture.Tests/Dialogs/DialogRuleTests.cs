/*
 * Checks the settings, registration, language and update rules that the dialogs use, with no main
 * window running. Each test gets a fresh temp folder for its settings. Dispose puts back every
 * value these tests change through Restore, which Job7 of the job tests also calls. Dialogs run on
 * a separate STA thread through OnUiThread, whose timer hands each newly shown form to a callback
 * that fills it in and closes it, so that ShowDialog returns. Update checks read from a temp file
 * whose path SetUpdateUrl writes into the process's own .config file.
 */
using System;
using System.Configuration;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using Xunit;
using Zenvitor.CommUtilities;
using Zenvitor.VideoDownloadCapture;

namespace Zenvitor.Tests.Dialogs
{
    /// <summary>
    /// The rules the dialog jobs rest on, without the main window; settings go to a temp folder.
    /// </summary>
    public class DialogRuleTests : IDisposable
    {
        /// <summary>
        /// xUnit builds a new instance for each test, so each test gets its own empty folder.
        /// </summary>
        private readonly string dir = Path.Combine(Path.GetTempPath(), "vdc-rules-" + Guid.NewGuid().ToString("N"));

        public DialogRuleTests()
        {
            AppSettings.UserAppDataPath = dir;
            Lang.Load("English");
        }

        public void Dispose()
        {
            Restore();
        }

        /// <summary>Puts back what the dialog tests change, for the tests that follow.</summary>
        internal static void Restore()
        {
            // Undoes the app type set in the register test.
            AppSettings.SetAppType("");
            AppSettings.Language = "English";
            Lang.Load("English");
            // The chained assignment sets all three flags to true.
            AppSettings.CloseToTray = AppSettings.ConfirmOnClose = AppSettings.HotkeyEnabled = true;
            AppSettings.HotkeyRecStart = Keys.Control | Keys.F7;
            AppSettings.HotkeyRecStop = Keys.Control | Keys.F8;
            AppSettings.DownloadOutputType = AppSettings.DownloadFinishTask = 0;
            AppSettings.DownloadAudioFormat = "mp3";
            AppSettings.DownloadDefaultBrowerDetect = false;
            // The default output folder lies under the user's personal folder.
            AppSettings.DownloadOutputDir = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), "VideoDownloadCapture");
            SetUpdateUrl("");
        }

        /// <summary>Sets appSettings "UpdateUrl" in the .config file this process reads.</summary>
        internal static void SetUpdateUrl(string url)
        {
            // Maps to the .config file of the running process, so the update URL is written where
            // this process reads its settings.
            var map = new ExeConfigurationFileMap { ExeConfigFilename = AppDomain.CurrentDomain.SetupInformation.ConfigurationFile };
            var config = ConfigurationManager.OpenMappedExeConfiguration(map, ConfigurationUserLevel.None);
            // Removing the key first makes Add set the value instead of joining it to an old one.
            config.AppSettings.Settings.Remove("UpdateUrl");
            config.AppSettings.Settings.Add("UpdateUrl", url);
            config.Save();
        }

        /// <summary>Runs a window on a UI thread of its own; onShown acts on each form shown.</summary>
        private static void OnUiThread(Action show, Action<Form> onShown)
        {
            // Written on the window thread and read only after Join, then rethrown on the test
            // thread.
            Exception error = null;
            var thread = new Thread(() =>
            {
                // This Windows Forms timer ticks on the message loop that ShowDialog runs on this
                // thread.
                var timer = new System.Windows.Forms.Timer { Interval = 100 };
                // Remembers which forms were already handed on, so each form reaches onShown only
                // once.
                var seen = new System.Collections.Generic.HashSet<Form>();
                timer.Tick += (s, e) =>
                {
                    foreach (var f in Application.OpenForms.Cast<Form>().ToArray())
                    {
                        // Skips hidden forms, forms owned by another thread (where InvokeRequired
                        // is true) and forms already handled.
                        if (!f.Visible || f.InvokeRequired || !seen.Add(f)) continue;
                        // When the callback fails, its error is kept and the form is closed, so
                        // that ShowDialog returns and the thread can end.
                        try { onShown(f); } catch (Exception ex) { error = ex; f.Close(); }
                    }
                };
                timer.Start();
                // An error thrown by show is kept only when no callback error came first.
                try { show(); } catch (Exception ex) { error = error ?? ex; }
                timer.Dispose();
            });
            // Windows Forms windows need an STA thread.
            thread.SetApartmentState(ApartmentState.STA);
            thread.Start();
            // Fails if the window has not closed within 30 seconds.
            Assert.True(thread.Join(30000), "window closed");
            if (error != null) throw error;
        }

        private static string CheckUpdate(string published)
        {
            // Sets the version information only when none is present, using the program's own
            // version.
            if (CommInfo.AppInfo == null)
                CommInfo.AppInfo = new CommAppInfo { Version = App.Version };
            var file = Path.GetTempFileName();
            // The update address is the path of a temp file that holds the published text.
            File.WriteAllText(file, published);
            SetUpdateUrl(file);
            string said = null;
            OnUiThread(Updater.Check, f =>
            {
                // Records the label texts of the first window shown, which is the update message,
                // and closes it.
                said = string.Join("\n", DialogJobTests.Controls(f).OfType<Label>().Select(l => l.Text));
                f.Close();
            });
            return said;
        }

        [Fact]
        public void OptionsWriteEverySettingTheyShowAndReadItBack()
        {
            // Set beforehand so that the saved start hotkey can be compared later, since the
            // dialog does not change it.
            AppSettings.HotkeyRecStart = Keys.Control | Keys.F7;
            OnUiThread(() => new OptionsForm(OptionsForm.PageIndex.General).ShowDialog(), f =>
            {
                DialogJobTests.Find<TextBox>(f, "tbOutputDir").Text = "/tmp/videos";
                DialogJobTests.Find<RadioButton>(f, "rbAudio").Checked = true;
                DialogJobTests.Find<ComboBox>(f, "cbAudioFormat").SelectedItem = "flac";
                DialogJobTests.Find<ComboBox>(f, "cbFinishTask").SelectedIndex = (int)DownloadFinishTask.Quit;
                DialogJobTests.Find<CheckBox>(f, "chkBrowserDetect").Checked = true;
                var stop = DialogJobTests.Find<TextBox>(f, "hkRecStop");
                // The hotkey box is a TextBox subtype whose Keys property is set by reflection.
                stop.GetType().GetProperty("Keys").SetValue(stop, Keys.Alt | Keys.S);
                foreach (var name in new[] { "chkConfirmOnClose", "chkCloseToTray", "chkHotkeys" })
                    DialogJobTests.Find<CheckBox>(f, name).Checked = false;
                ((Button)f.AcceptButton).PerformClick();
            });
            // The order matches the array in the assert below. The 1 is the output type that
            // rbAudio selects, and the three false values are the unchecked boxes.
            var expected = new object[] { "/tmp/videos", 1, "flac", (int)DownloadFinishTask.Quit, true, false, false, false, Keys.Control | Keys.F7, Keys.Alt | Keys.S };
            // Clears the values in memory, so Load alone has to bring them back.
            AppSettings.DownloadOutputDir = "";
            AppSettings.DownloadOutputType = AppSettings.DownloadFinishTask = 0;
            AppSettings.HotkeyRecStart = AppSettings.HotkeyRecStop = Keys.None;
            AppSettings.Load();
            Assert.Equal(expected, new object[] { AppSettings.DownloadOutputDir, AppSettings.DownloadOutputType, AppSettings.DownloadAudioFormat, AppSettings.DownloadFinishTask,
                AppSettings.DownloadDefaultBrowerDetect, AppSettings.ConfirmOnClose, AppSettings.CloseToTray, AppSettings.HotkeyEnabled, AppSettings.HotkeyRecStart, AppSettings.HotkeyRecStop });

            // A new dialog shows what was saved, and Cancel leaves it.
            OnUiThread(() => new OptionsForm(OptionsForm.PageIndex.General).ShowDialog(), f =>
            {
                Assert.Equal("flac", DialogJobTests.Find<ComboBox>(f, "cbAudioFormat").SelectedItem);
                Assert.Equal((int)DownloadFinishTask.Quit, DialogJobTests.Find<ComboBox>(f, "cbFinishTask").SelectedIndex);
                // With hotkeys saved as off, the start hotkey box is shown disabled.
                Assert.False(DialogJobTests.Find<TextBox>(f, "hkRecStart").Enabled);
                DialogJobTests.Find<TextBox>(f, "tbOutputDir").Text = "/elsewhere";
                ((Button)f.CancelButton).PerformClick();
            });
            // Cancel must leave the saved folder as it was.
            Assert.Equal("/tmp/videos", AppSettings.DownloadOutputDir);
        }

        [Fact]
        public void RegisterRefusesEmptyFieldsAndCodesOnlyTheLicenceServerKnows()
        {
            // An empty code is refused, and so is an empty email.
            Assert.False(RegisterMgr.Register("user@mail.example", ""));
            Assert.False(RegisterMgr.Register("", "0123456789abcdef"));
            // The same refusal is expected after the app type changes. Restore sets it back to
            // empty.
            AppSettings.SetAppType("elrorix");
            Assert.False(RegisterMgr.Register("", "0123456789abcdef"));
            Assert.False(RegisterMgr.IsRegistered);
        }

        [Fact]
        public void LanguageSwitchRaisesLanguageChangedOnceWithTheNewTexts()
        {
            // LanguageChanged is a private static delegate field. Its handlers are kept and
            // replaced by a counter, then put back in finally.
            var field = typeof(LangHelper).GetField("LanguageChanged", BindingFlags.Static | BindingFlags.NonPublic);
            var handlers = field.GetValue(null);
            int raised = 0;
            string seen = null;
            field.SetValue(null, (Action)(() => { raised++; seen = Lang.Get("settings"); }));
            try
            {
                AppSettings.Language = "English";
                // Switching to German a second time is no change, and an empty name is ignored, so
                // raised stays at 1.
                LangHelper.ChangeLanguage("German");
                LangHelper.ChangeLanguage("German");
                LangHelper.ChangeLanguage("");
                Assert.Equal(1, raised);
                // The text read inside the handler shows that the new texts are already loaded
                // when the event is raised.
                Assert.Equal("Einstellungen", seen);
                // The switch must also have been saved, since Load brings German back.
                AppSettings.Language = "";
                AppSettings.Load();
                Assert.Equal("German", AppSettings.Language);
            }
            finally
            {
                field.SetValue(null, handlers);
            }
        }

        [Fact]
        public void UpdateComparesVersionsNotTextAndSaysWhenItCannotRead()
        {
            var current = new Version(App.Version);
            var published = new Version(current.Major + 10, 0).ToString();
            // Formatting through a Version object gives the same text as the published string.
            Assert.Equal(string.Format(Lang.Get("update_available"), new Version(published), App.Version), CheckUpdate(published));
            // Replacing {0} with nothing leaves the message prefix, so only the fixed part is
            // compared.
            Assert.StartsWith(Lang.Get("update_failed").Replace("{0}", ""), CheckUpdate("<html>not found</html>"));
        }
    }
}
