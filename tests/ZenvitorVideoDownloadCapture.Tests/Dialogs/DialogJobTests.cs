/*
 * Drives the running program's main window from the test thread, the way a user does. Each test
 * clicks a menu item or calls a private handler through BeginInvoke, waits for the window it opens
 * to show among Application.OpenForms, and fills its controls on the program's UI thread through
 * p.Ui. It then presses the window's buttons and checks the resulting settings, files or message
 * text. The ProgramSession fixture holds a single program run for the whole class, so a value one
 * test saves, such as the output folder in Job1 or the German language in Job6, is what the later
 * tests start from. The constructor clears the start-up trial windows, and Job7 ends the run,
 * reloads the settings from disk and then puts the defaults back through DialogRuleTests.Restore.
 */
using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using System.Windows.Forms;
using Newtonsoft.Json.Linq;
using Xunit;
using Zenvitor.CommUtilities;
using Zenvitor.Tests.Start;
using Zenvitor.VideoDownloadCapture;
using Zenvitor.VideoDownloadCapture.Controls;

namespace Zenvitor.Tests.Dialogs
{
    /// <summary>
    /// The menu, header and dialog jobs in one run of the program; the tests follow it in name
    /// order, the last one closes it and reads the settings back as a new start does.
    /// </summary>
    [TestCaseOrderer("Zenvitor.Tests.Start.ByNameOrderer", "ZenvitorVideoDownloadCapture.Tests")]
    public class DialogJobTests : IClassFixture<ProgramSession>
    {
        /// <summary>
        /// The single program run that every test of this class shares, handed in by the class
        /// fixture.
        /// </summary>
        private readonly ProgramSession p;

        public DialogJobTests(ProgramSession session)
        {
            p = session;
            // The trial windows of the start are answered first (closed); the test answers the
            // windows it opens.
            ProgramSession.Wait(() => p.Count("LimitedWindow") >= 2, "trial windows");
            // Each pass presses the accept button of whichever trial window is showing, and the
            // wait ends only on a pass that finds none visible.
            ProgramSession.Wait(() =>
            {
                var trial = Showing("LimitedWindow");
                // The click is posted with BeginInvoke because the window may be modal, and the
                // test thread must not wait for its message loop.
                if (trial != null)
                    trial.BeginInvoke((MethodInvoker)(() => ((Button)trial.AcceptButton).PerformClick()));
                return trial == null;
            }, "trial windows closed");
            // From here on Keep accepts every form. Job3 and Job7 set it to null before they wait
            // for windows to go away without pressing anything themselves.
            p.Keep = f => true;
        }

        private T Field<T>(string name) { return p.Field<T>(name); }

        /// <summary>Clicks a menu item as the user does (the click may open a modal window).</summary>
        private void Click(string item)
        {
            var menuItem = Field<ToolStripItem>(item);
            // BeginInvoke posts the click and returns at once, so a modal window that the item
            // opens does not block the test thread. Callers then pick the window up with WaitForm.
            p.Form.BeginInvoke((MethodInvoker)menuItem.PerformClick);
        }

        /// <summary>A window of this run (not one left by an earlier run in this process), or null.</summary>
        private Form Showing(string name)
        {
            // ToArray takes a snapshot of OpenForms before filtering, because the UI thread can
            // change the collection meanwhile. A form matches by its Name or by its type name.
            // !f.InvokeRequired is evaluated on the session's UI thread, so it keeps only forms
            // owned by that thread.
            return Application.OpenForms.Cast<Form>().ToArray().FirstOrDefault(f => f.Visible && !f.IsDisposed
                && (f.Name == name || f.GetType().Name == name) && p.Ui(() => !f.InvokeRequired));
        }

        private Form WaitForm(string name)
        {
            Form form = null;
            // The assignment inside the lambda hands the form that was found out of the polling
            // loop.
            ProgramSession.Wait(() => (form = Showing(name)) != null, name);
            return form;
        }

        internal static T Find<T>(Form form, string name) where T : Control
        {
            // Searches the whole control tree. Single throws when the name matches no control or
            // more than one, so a renamed or duplicated control fails the test at this point.
            return (T)form.Controls.Find(name, true).Single();
        }

        /// <summary>The text of a message box, which is then closed.</summary>
        private string ReadMessage()
        {
            var box = WaitForm("MessageBoxForm");
            // Joins the text of every label in the box, at any depth, with newlines, and reads it
            // on the UI thread.
            var text = p.Ui(() => string.Join("\n", Controls(box).OfType<Label>().Select(l => l.Text)));
            box.BeginInvoke((MethodInvoker)(() => ((Button)box.AcceptButton).PerformClick()));
            // Waiting for IsDisposed means that a following ReadMessage cannot find this same box
            // again, because Showing skips disposed forms.
            ProgramSession.Wait(() => box.IsDisposed, "message closed");
            return text;
        }

        internal static Control[] Controls(Control parent)
        {
            // Depth first, each control comes before its own children. The properties are read on
            // the calling thread, so callers run it inside p.Ui or on the form's own thread.
            return parent.Controls.Cast<Control>().SelectMany(c => new[] { c }.Concat(Controls(c))).ToArray();
        }

        private static System.Reflection.MethodInfo Handler(string name)
        {
            // Looks up a private instance method of the main form by name. The lookup returns null
            // when no such method exists, and Invoke on that null throws NullReferenceException in
            // the caller.
            return typeof(VDCMainForm).GetMethod(name, System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.NonPublic);
        }

        private void Press(Form form, Func<Button> button)
        {
            // The button is looked up inside the posted call, so the lookup runs on the form's UI
            // thread as well.
            form.BeginInvoke((MethodInvoker)(() => button().PerformClick()));
        }

        [Fact]
        public void Job1_OptionsSetOutputFolderAndCloseToTray()
        {
            // The folder lies under this run's data folder. Job7 later reads it back from the
            // settings file.
            var outDir = Path.Combine(p.DataDir, "out");
            Click("tsmiMainSettings");
            var options = WaitForm("OptionsForm");
            p.Ui(() =>
            {
                Find<TextBox>(options, "tbOutputDir").Text = outDir;
                Find<CheckBox>(options, "chkCloseToTray").Checked = false;
            });
            Press(options, () => (Button)options.AcceptButton);
            ProgramSession.Wait(() => options.IsDisposed, "options closed");

            // Both the in-memory settings and the JSON file are checked, so the test fails if OK
            // applies the values without saving them.
            Assert.Equal(outDir, AppSettings.DownloadOutputDir);
            Assert.False(AppSettings.CloseToTray);
            var saved = JObject.Parse(File.ReadAllText(AppSettings.SettingsFile));
            Assert.Equal(outDir, (string)saved["DownloadOutputDir"]);
            Assert.False((bool)saved["CloseToTray"]);
        }

        [Fact]
        public void Job2_RegisterRefusesWrongCodeAndEmptyFields()
        {
            Click("tsmiMainRegister");
            var form = WaitForm("RegisterForm");
            p.Ui(() =>
            {
                Find<TextBox>(form, "tbEmail").Text = "user@mail.example";
                // This code is expected to be refused.
                Find<TextBox>(form, "tbCode").Text = "0123456789abcdef";
            });
            Press(form, () => (Button)form.AcceptButton);
            // ReadMessage closes the refusal box. The register form stays open for the second try.
            Assert.Contains(Lang.Get("register_failed"), ReadMessage());

            // Second try: an empty email with the same code.
            p.Ui(() => Find<TextBox>(form, "tbEmail").Text = "");
            Press(form, () => (Button)form.AcceptButton);
            Assert.Contains(Lang.Get("register_failed"), ReadMessage());
            // The form must still be open after both refusals, and no registration may have
            // happened.
            Assert.True(p.Ui(() => form.Visible));
            Assert.False(RegisterMgr.IsRegistered);
            // Closed here so that later tests start with no register window open.
            p.Ui(() => form.Close());
        }

        [Fact]
        public void Job3_AboutAppsWebPagesStoreAndAccountOpenWhatTheyShould()
        {
            string path;
            // The returned path is the file that collects the opened addresses. The out value is
            // the PATH that the finally block puts back.
            var opened = p.FakeXdgOpen("$1", out path);
            // With Keep null, the windows opened below are expected to close without the test
            // pressing anything, as the waits in the loop require.
            p.Keep = null;
            try
            {
                foreach (var item in new[] { "tsmiMainUserGuide", "tsmiMainSupport", "tsmiMainForum", "tsmiMainSuggestWebsite", "tsmiAppsMoblie", "tsmiAppsMore" })
                    Click(item);
                // This handler is not on a menu, so it is called by reflection on the UI thread
                // with no arguments.
                p.Ui(() => Handler("OnFreeVipButtonClicked").Invoke(p.Form, null));
                var expected = new[] { Urls.FAQ, Urls.Support, Urls.Forum, Urls.SuggestSites, Urls.PhoneManagerHome, Urls.ZenvitorHome, "https://www.vendor.example/community/topic/free-vip-video-download-capture.html" };
                // Waits until the file holds one line per expected address. Both lists are then
                // compared sorted, so only the set of addresses counts and not the order of
                // opening.
                ProgramSession.Wait(() => File.Exists(opened) && File.ReadAllLines(opened).Length == expected.Length, "pages opened");
                Assert.Equal(expected.OrderBy(u => u), File.ReadAllLines(opened).OrderBy(u => u));

                // Each window is closed before the next one opens.
                var windows = new[] { "tsmiMainAbout", "AboutForm", "tsmiAppsAudioEdit", "AudioEditorForm", "tsmiAppsiItunes", "iTunesForm",
                    "OnStoreButtonClicked", "PurchaseWindow", "OnAccountButtonClicked", "AccountWindow", "btnActivate_RegionClick", "ActiveWindow" };
                // The array holds an action and a window name in turn. With i stepping by 2, i=0
                // gives tsmiMainAbout and AboutForm, and i=10 gives btnActivate_RegionClick and
                // ActiveWindow.
                for (int i = 0; i < windows.Length; i += 2)
                {
                    var action = windows[i];
                    var window = windows[i + 1];
                    // Names that start with tsmi are menu items. The rest are private handlers,
                    // called with no arguments or with (null, EventArgs.Empty), chosen by their
                    // parameter count.
                    if (action.StartsWith("tsmi"))
                        Click(action);
                    else
                        p.Form.BeginInvoke((MethodInvoker)(() => Handler(action).Invoke(p.Form, Handler(action).GetParameters().Length == 0 ? null : new object[] { null, EventArgs.Empty })));
                    // The window has to show up exactly once by its name before the test waits for
                    // it to be gone.
                    ProgramSession.Wait(() => p.Count(window) == 1, window);
                    ProgramSession.Wait(() => Showing(window) == null, window + " closed");
                }
            }
            finally
            {
                // Restores PATH even when an assertion fails.
                Environment.SetEnvironmentVariable("PATH", path);
            }
        }

        [Fact]
        public void Job4_CheckForUpdatesSaysNewerOrLatest()
        {
            // Asks the system for an unused loopback port for the local version server.
            var port = FreePort();
            var published = "99.1.0.0";
            using (var server = new HttpListener())
            {
                server.Prefixes.Add("http://127.0.0.1:" + port + "/");
                server.Start();
                // Answers every request, whatever its path, with the current value of published
                // and a newline. Because published is read per request, the second check sees the
                // changed value.
                new Thread(() =>
                {
                    // The loop ends once the listener stops. A GetContext that fails when the
                    // using block disposes the server is caught below.
                    while (server.IsListening)
                    {
                        try
                        {
                            var context = server.GetContext();
                            var body = Encoding.UTF8.GetBytes(published + "\n");
                            context.Response.OutputStream.Write(body, 0, body.Length);
                            context.Response.Close();
                        }
                        catch (Exception) { }
                    }
                }) { IsBackground = true }.Start();
                // Points the program's update check at the local listener.
                DialogRuleTests.SetUpdateUrl("http://127.0.0.1:" + port + "/version.txt");
                try
                {
                    Click("tsmiMainUpdate");
                    // The message takes the published version first and the running version
                    // second.
                    Assert.Equal(string.Format(Lang.Get("update_available"), published, App.Version), ReadMessage());

                    // Publishing the running version itself has to turn the answer into the
                    // "latest" message.
                    published = App.Version;
                    Click("tsmiMainUpdate");
                    Assert.Equal(string.Format(Lang.Get("update_latest"), App.Version), ReadMessage());
                }
                finally
                {
                    // Clears UpdateUrl again, even when an assertion fails.
                    DialogRuleTests.SetUpdateUrl("");
                }
            }
        }

        [Fact]
        public void Job5_FeedbackSavesReportWithLogFiles()
        {
            // The old value is kept for the finally block.
            var config = Environment.GetEnvironmentVariable("XDG_CONFIG_HOME");
            var home = Path.Combine(p.DataDir, "xdg");
            // The report is expected under XDG_CONFIG_HOME. Pointing it into this run's data
            // folder lets the test find exactly one report folder.
            Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", home);
            try
            {
                // The log names are read before the report is made, so that the test can check
                // that each one is copied into it.
                var logs = Directory.GetFiles(Path.Combine(AppSettings.UserAppDataPath, "log")).Select(Path.GetFileName).ToArray();
                // At least one log must exist, or Assert.All below would pass on an empty list.
                Assert.NotEmpty(logs);
                Click("tsmiFeedback");
                var form = WaitForm("FeedbackWindow");
                // The only multiline text box is the message field.
                p.Ui(() => Controls(form).OfType<TextBox>().Single(t => t.Multiline).Text = "The download stops at 50%.");
                // The send button is the one whose DialogResult is OK. It is pressed by posting,
                // since the window is modal.
                Press(form, () => Controls(form).OfType<Button>().Single(b => b.DialogResult == DialogResult.OK));
                // Closes the confirmation box. Its text is not checked.
                ReadMessage();

                // Single requires exactly one report folder in the fresh XDG folder.
                var report = Directory.GetDirectories(Path.Combine(home, "Zenvitor", "CommUtilities", "Feedback")).Single();
                // EndsWith allows the message file to hold other text before the user's message.
                Assert.EndsWith("The download stops at 50%.", File.ReadAllText(Path.Combine(report, "message.txt")));
                Assert.All(logs, log => Assert.True(File.Exists(Path.Combine(report, log)), log));
            }
            finally
            {
                // Puts the old XDG_CONFIG_HOME back, even when an assertion fails.
                Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", config);
            }
        }

        [Fact]
        public void Job6_LanguageSwitchChangesMenusTilesAndTitlesAtOnce()
        {
            var langMenu = Field<ToolStripMenuItem>("tsmiMainLang");
            var items = p.Ui(() => langMenu.DropDownItems.Cast<ToolStripItem>().Select(i => i.Text).ToArray());
            // The language menu must list exactly English and Deutsch, in that order.
            Assert.Equal(new[] { "English", "Deutsch" }, items);
            var german = p.Ui(() => langMenu.DropDownItems.Cast<ToolStripItem>().Single(i => i.Text == "Deutsch"));
            // The click runs on the UI thread and returns only after the switch, so the checks
            // below see its result at once.
            p.Ui(() => german.PerformClick());

            // The setting holds "German" while the menu shows "Deutsch".
            Assert.Equal("German", AppSettings.Language);
            // Menu items, a tab tile title and a round button are checked, so each kind of control
            // must take the new text right away.
            Assert.Equal("Einstellungen", p.Ui(() => Field<ToolStripItem>("tsmiMainSettings").Text));
            Assert.Equal("Beenden", p.Ui(() => Field<ToolStripItem>("tsmiExit").Text));
            Assert.Equal("Erkennen", p.Ui(() => Field<MainTabTile>("tileDetecting").Title));
            Assert.Equal("Aktivieren", p.Ui(() => Field<RoundButton2>("btnActivate").TextStr));
            // The new language must also be written to the settings file.
            Assert.Equal("German", (string)JObject.Parse(File.ReadAllText(AppSettings.SettingsFile))["Language"]);
        }

        [Fact]
        public void Job7_ClosingExitsAndSettingsAreReadAtNextStart()
        {
            try
            {
                // The folder that Job1 saved.
                var outDir = AppSettings.DownloadOutputDir;
                // Keep is cleared before the main window closes.
                p.Keep = null;
                // Job1 turned CloseToTray off, so closing is expected to end the program, which
                // the wait for Exited checks.
                p.Ui(() => p.Form.Close());
                ProgramSession.Wait(() => p.Exited, "program exit");

                // Overwrites the in-memory values, so the asserts below can pass only if Load
                // reads them back from the file.
                AppSettings.CloseToTray = true;
                AppSettings.DownloadOutputDir = AppSettings.Language = "";
                AppSettings.Load();
                LangHelper.Initilize();
                Assert.False(AppSettings.CloseToTray);
                Assert.Equal(outDir, AppSettings.DownloadOutputDir);
                // The German text for tab_record shows that the language Job6 saved was picked up
                // again.
                Assert.Equal("Aufnahme", Lang.Get("tab_record"));
            }
            finally
            {
                // Puts back the defaults for the test classes that follow, even when an assertion
                // fails.
                DialogRuleTests.Restore();
            }
        }

        private static int FreePort()
        {
            // Port 0 makes the system choose a free loopback port. The port is read and the
            // listener is released, so that HttpListener can bind it.
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            var port = ((IPEndPoint)listener.LocalEndpoint).Port;
            listener.Stop();
            return port;
        }
    }
}
