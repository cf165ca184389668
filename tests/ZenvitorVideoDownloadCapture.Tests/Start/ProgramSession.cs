using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using Xunit;
using Xunit.Abstractions;
using Xunit.Sdk;
using Zenvitor.VideoDownloadCapture;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace Zenvitor.Tests.Start
{
    /// <summary>
    /// The program started in this process through Program.Main, on its own UI thread, with its
    /// data folder in a temp folder. Windows the program opens are noted by Name (or type name);
    /// trial and close dialogs are answered so the run goes on. A run that does not end within
    /// Limit fails its class, and no later run starts beside it; so does a call to the program's
    /// UI thread that does not come back (a window left open).
    /// </summary>
    public sealed class ProgramSession : IDisposable
    {
        /// <summary>When set, the next session starts on this data folder (a restart).</summary>
        public static string ReuseDataDir;
        public static readonly TimeSpan Limit = TimeSpan.FromMinutes(2);
        private static ProgramSession last;
        public readonly string DataDir = ReuseDataDir ?? Path.Combine(Path.GetTempPath(), "vdc-test-" + Guid.NewGuid().ToString("N"));
        public readonly List<string> Opened = new List<string>();
        /// <summary>Windows for which this returns true are left open for the test to answer.</summary>
        public Func<Form, bool> Keep;
        private readonly Thread ui;
        private readonly System.Threading.Timer watcher;
        private readonly HashSet<Form> seen = new HashSet<Form>();
        private readonly System.Collections.Concurrent.ConcurrentDictionary<Form, DateTime> answered = new System.Collections.Concurrent.ConcurrentDictionary<Form, DateTime>();

        static ProgramSession()
        {
            // The test servers and the program's engines keep pool threads busy;
            // the tray's blink timer and the converter's worker must not wait for new ones.
            ThreadPool.SetMinThreads(64, 64);
        }

        public ProgramSession()
        {
            if (last != null && !last.Exited)
                throw new InvalidOperationException("An earlier program run in this test host has not ended.");
            AppSettings.UserAppDataPath = DataDir;
            if (ReuseDataDir == null) // fresh settings, as in a new process: the trial's counts start at 0
                AppSettings.DownloadCompletedConcurrency = AppSettings.DownloadCompletedConcurrencyCus = AppSettings.DownloadCompletedConcurrencyDec = 0;
            // Each run starts as a new process would: no main window, hotkeys or log file of an earlier run.
            typeof(VDCMainForm).GetField("instance", BindingFlags.Static | BindingFlags.NonPublic).SetValue(null, null);
            Zenvitor.CommUtilities.HotkeyHelper.UnRegisterHotkeys();
            Environment.SetEnvironmentVariable("VDCAppDataPath", DataDir);
            var logs = log4net.LogManager.GetRepository(typeof(VDCMainForm).Assembly);
            logs.ResetConfiguration();
            log4net.Config.XmlConfigurator.Configure(logs, new FileInfo(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "log4net.config")));
            var main = typeof(VDCMainForm).Assembly.GetType("Zenvitor.VideoDownloadCapture.Program").GetMethod("Main", BindingFlags.Static | BindingFlags.NonPublic);
            ui = new Thread(() => main.Invoke(null, null));
            ui.SetApartmentState(ApartmentState.STA);
            ui.IsBackground = true;
            ui.Start();
            last = this;
            // A tick that finds the last one still busy passes (no pool thread waits on it).
            watcher = new System.Threading.Timer(_ =>
            {
                if (!Monitor.TryEnter(seen)) return;
                try { AnswerDialogs(); }
                finally { Monitor.Exit(seen); }
            }, null, 100, 100);
            Wait(() => Form != null && Form.Visible, "main window shown");
        }

        /// <summary>
        /// The main window once the program has made it (read without creating it here).
        /// </summary>
        public VDCMainForm Form
        {
            get { return (VDCMainForm)typeof(VDCMainForm).GetField("instance", BindingFlags.Static | BindingFlags.NonPublic).GetValue(null); }
        }
        public bool Exited { get { return !ui.IsAlive; } }

        public int Count(string name) { lock (Opened) return Opened.Count(n => n == name); }

        /// <summary>
        /// Notes each window once and answers it; one that stays open (an answer that came before
        /// its dialog loop began is lost) is answered again each second until it hides.
        /// </summary>
        private void AnswerDialogs()
        {
            Form[] forms;
            try { forms = Application.OpenForms.Cast<Form>().ToArray(); }
            catch (InvalidOperationException) { return; }
            foreach (var f in forms)
            {
                if (f == Form || f is DisableMaskForm || !f.Visible)
                    continue;
                if (seen.Add(f))
                {
                    lock (Opened) Opened.Add(string.IsNullOrEmpty(f.Name) ? f.GetType().Name : f.Name);
                    var keep = Keep;
                    if (keep != null && keep(f))
                        continue;
                    answered[f] = DateTime.MinValue;
                    f.BeginInvoke((MethodInvoker)(() => f.VisibleChanged += (s, e) => answered.TryRemove(f, out _)));
                }
                DateTime at;
                if (!answered.TryGetValue(f, out at) || DateTime.Now - at < TimeSpan.FromSeconds(1))
                    continue;
                answered[f] = DateTime.Now;
                f.BeginInvoke((MethodInvoker)(() =>
                {
                    var accept = f.AcceptButton as Button;
                    if (accept != null) accept.PerformClick(); else f.Close();
                }));
            }
        }

        public T Ui<T>(Func<T> func)
        {
            if (!Form.InvokeRequired) return func();
            // What the call throws is thrown here (an exception of a BeginInvoke goes to the program).
            Exception error = null;
            var call = Form.BeginInvoke((Func<T>)(() =>
            {
                try { return func(); }
                catch (Exception e) { error = e; return default(T); }
            }));
            if (!call.AsyncWaitHandle.WaitOne(Limit))
                throw new TimeoutException("Waited for: the program's UI thread (a window left open?)");
            var result = (T)Form.EndInvoke(call);
            if (error != null) System.Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(error).Throw();
            return result;
        }
        public void Ui(Action action) { Ui<object>(() => { action(); return null; }); }

        public T Field<T>(string name)
        {
            var field = typeof(VDCMainForm).GetField(name, BindingFlags.Instance | BindingFlags.NonPublic);
            return Ui(() => (T)field.GetValue(Form));
        }

        /// <summary>A click on the button (PerformClick would ask for focus the test display may not give).</summary>
        public static void Click(Button button)
        {
            typeof(Button).GetMethod("OnClick", BindingFlags.Instance | BindingFlags.NonPublic).Invoke(button, new object[] { EventArgs.Empty });
        }

        /// <summary>
        /// Puts an xdg-open first on PATH that appends the words it is given (shell words such as
        /// "$1") to the file it returns; the PATH as it was comes back in oldPath.
        /// </summary>
        public string FakeXdgOpen(string words, out string oldPath)
        {
            var bin = Path.Combine(DataDir, "bin");
            var opened = Path.Combine(DataDir, "opened.txt");
            Directory.CreateDirectory(bin);
            File.WriteAllText(Path.Combine(bin, "xdg-open"), "#!/bin/sh\necho \"" + words + "\" >> '" + opened + "'\n");
            System.Diagnostics.Process.Start("chmod", "+x " + Path.Combine(bin, "xdg-open")).WaitForExit();
            oldPath = Environment.GetEnvironmentVariable("PATH");
            Environment.SetEnvironmentVariable("PATH", bin + ":" + oldPath);
            return opened;
        }

        public static void Wait(Func<bool> condition, string what, int seconds = 30)
        {
            var end = DateTime.Now.AddSeconds(seconds);
            while (!condition())
            {
                if (DateTime.Now > end) throw new TimeoutException("Waited for: " + what);
                Thread.Sleep(100);
            }
        }

        public void Dispose()
        {
            var end = DateTime.Now + Limit;
            try
            {
                // A quit that comes while a dialog holds the main window is lost: it is sent
                // again while the window is free and the run goes on.
                while (!Exited && DateTime.Now < end)
                {
                    if (Ui(() => Form.Enabled && !Form.IsDisposed))
                        Form.BeginInvoke((MethodInvoker)(() => VDCMainForm.QuitApp()));
                    ui.Join(2000);
                }
            }
            catch (InvalidOperationException)
            {
                // The window is gone: the run is ending.
            }
            var ended = ui.Join(Limit);
            watcher.Dispose();
            if (!ended) throw new TimeoutException("Waited for: the program run to end");
        }
    }

    /// <summary>
    /// Runs a class's tests in the order of their names, for tests that follow one program run.
    /// </summary>
    public class ByNameOrderer : ITestCaseOrderer
    {
        public IEnumerable<TTestCase> OrderTestCases<TTestCase>(IEnumerable<TTestCase> testCases) where TTestCase : ITestCase
        {
            return testCases.OrderBy(t => t.TestMethod.Method.Name, StringComparer.Ordinal);
        }
    }
}
