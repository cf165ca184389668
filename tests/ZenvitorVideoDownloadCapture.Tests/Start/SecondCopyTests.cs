using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using Xunit;

namespace Zenvitor.Tests.Start
{
    /// <summary>
    /// The built program started as its own processes (mono), in a home and temp folder of their
    /// own, on the test's display.
    /// </summary>
    public class SecondCopyTests
    {
        private readonly string home = Path.Combine(Path.GetTempPath(), "vdc-" + Guid.NewGuid().ToString("N").Substring(0, 8));
        /// <summary>The program's settings and log folder in that home.</summary>
        private string DataDir { get { return Path.Combine(home, ".config", "Zenvitor", "VideoDownloadCapture"); } }

        private Process Start(string args)
        {
            var info = new ProcessStartInfo("mono", "ZenvitorVideoDownloadCapture.exe " + args)
            {
                WorkingDirectory = AppDomain.CurrentDomain.BaseDirectory,
                UseShellExecute = false,
            };
            info.EnvironmentVariables["HOME"] = home;
            info.EnvironmentVariables["TMPDIR"] = home;
            info.EnvironmentVariables.Remove("XDG_CONFIG_HOME");
            return Process.Start(info);
        }

        private static string Run(string file, string args)
        {
            var info = new ProcessStartInfo(file, args) { UseShellExecute = false, RedirectStandardOutput = true, RedirectStandardError = true };
            using (var p = Process.Start(info))
            {
                var output = p.StandardOutput.ReadToEnd();
                p.WaitForExit();
                return output;
            }
        }

        /// <summary>
        /// Answers the trial windows the first copy shows (modal, they hold the window back) by
        /// clicking their Close buttons.
        /// </summary>
        private static string[] Click(string buttonText)
        {
            var ids = Run("xdotool", "search --name ^" + buttonText + "$").Split(new[] { '\n' }, StringSplitOptions.RemoveEmptyEntries);
            foreach (var id in ids)
                Run("xdotool", "mousemove --window " + id + " 5 5 click 1");
            return ids;
        }

        /// <summary>
        /// Map state of the window whose handle the first copy saved in its settings.
        /// </summary>
        private int handle;

        private string MainWindowState()
        {
            var settings = Path.Combine(DataDir, "settings.json");
            try { handle = (int)Newtonsoft.Json.Linq.JObject.Parse(File.ReadAllText(settings))["MainWindowHandle"]; }
            catch (Exception) { return "none"; }
            var output = Run("xwininfo", "-id " + handle);
            return output.Contains("IsViewable") ? "shown" : output.Contains("Map State") ? "hidden" : "none";
        }

        [Fact]
        public void SecondCopyBringsFirstForwardAndExitsWithCodeOne()
        {
            // Closing the window quits at once; a tray takes the program's icon.
            Directory.CreateDirectory(DataDir);
            File.WriteAllText(Path.Combine(DataDir, "settings.json"), "{\"ConfirmOnClose\": false, \"CloseToTray\": false}");
            var tray = Process.Start(new ProcessStartInfo("trayer", "--edge bottom --align right --width 10") { UseShellExecute = false });
            var first = Start("autoStart");
            try
            {
                // Started with Windows, the window hides itself after its first show; the trial
                // windows (CheckLicense and the delayed WarnTrial) are answered first.
                var trialWindows = new HashSet<string>();
                ProgramSession.Wait(() => { var open = Click("Close"); trialWindows.UnionWith(open); return open.Length == 0 && trialWindows.Count >= 2 && MainWindowState() == "hidden"; }, "first copy started", 60);

                var second = Start("");
                Assert.True(second.WaitForExit(30000));
                Assert.Equal(1, second.ExitCode);
                ProgramSession.Wait(() => { Click("Close"); return MainWindowState() == "shown"; }, "first copy's window shown");

                var log = Path.Combine(DataDir, "log", "vdc.log");
                Assert.Contains("App starting...", File.ReadAllText(log));

                // The frame's close button, 11 pixels from the right and 14 from the top, 18 square.
                var width = int.Parse(Run("xwininfo", "-id " + handle).Split('\n').First(l => l.Trim().StartsWith("Width:")).Split(':')[1]);
                Run("xdotool", "mousemove --window " + handle + " " + (width - 20) + " 23 click 1");
                Assert.True(first.WaitForExit(5000), "the program ends within 5 s of quitting");
            }
            finally
            {
                if (!first.HasExited)
                    first.Kill();
                first.WaitForExit();
                tray.Kill();
            }
        }
    }
}
