// Stand-in for vsffmpeg.exe, the maker's ffmpeg command-line tool that VideoFileHelper runs from
// the program folder (e.g. -i video -i audio -c copy out). It runs the system's ffmpeg (Debian's,
// found on PATH) with the same arguments; ffmpeg's output and error streams are inherited and its
// exit code is returned.
using System;
using System.Diagnostics;
using System.Linq;
using System.Text.RegularExpressions;

namespace VsFFmpeg
{
    internal static class Program
    {
        private static int Main(string[] args)
        {
            var info = new ProcessStartInfo("ffmpeg", string.Join(" ", args.Select(Quote)))
            {
                UseShellExecute = false
            };
            try
            {
                using (var process = Process.Start(info))
                {
                    process.WaitForExit();
                    return process.ExitCode;
                }
            }
            catch (Exception ex)
            {
                Console.Error.WriteLine("vsffmpeg: cannot run ffmpeg: " + ex.Message);
                return 127;
            }
        }

        /// <summary>Quotes one argument so that it comes back whole: Mono splits Arguments the way a
        /// POSIX shell does, where single quotes keep everything literal.</summary>
        private static string Quote(string arg)
        {
            return arg.Length > 0 && Regex.IsMatch(arg, @"^[\w@%+=:,./-]+$")
                ? arg
                : "'" + arg.Replace("'", "'\\''") + "'";
        }
    }
}
