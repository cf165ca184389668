/*
 * Stand-in for the maker's screen-recorder engine (Zenvitor.Utils.Record.Rec).
 * Records the X display named by $DISPLAY with Debian's ffmpeg (x11grab) into
 * RecorderConfig.OutputFolder. Each start or resume records one segment; pause ends the
 * segment, and stop joins the segments (ffmpeg concat) into one mp4. The commands run one
 * after another on a background task, so the events are raised off the caller's thread.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using Zenvitor.Utils.ScreenRecorder;

namespace Zenvitor.Utils.Record
{
    public enum enumRecStatus
    {
        Stop,
        Start,
        Pause
    }

    public enum enumErrorCode
    {
        None,
        NoDisplay,
        StartFailed,
        RecordFailed,
        OutputFailed
    }

    public enum enumRecStopType
    {
        /// <summary>Stopped by the user.</summary>
        Normal,
        /// <summary>Stopped because the recorder was uninitialised (program exit).</summary>
        Exit
    }

    public static class Rec
    {
        public static event Action<string> onStart;
        public static event Action<string, enumErrorCode, string> onError;
        public static event Action<string, long> onPaused;
        public static event Action<string> onResume;
        public static event Action<string, enumRecStopType, string, long> onStopping;

        private static readonly object sync = new object();
        private static Task queue = Task.FromResult(0);
        private static Session session;
        private static enumRecStatus status = enumRecStatus.Stop;

        public static enumRecStatus Status
        {
            get { lock (sync) { return status; } }
        }

        /// <summary>
        /// Begins a recording session. Returns false if one is already running. onStart (or
        /// onError when the display cannot be recorded) follows from a background thread.
        /// </summary>
        public static bool Start(string identify)
        {
            Session s;
            lock (sync)
            {
                if (status != enumRecStatus.Stop)
                {
                    return false;
                }
                status = enumRecStatus.Start;
                s = session = new Session(identify ?? Guid.NewGuid().ToString("N"));
            }

            Post(() => Begin(s));
            return true;
        }

        public static void Pause()
        {
            Session s;
            lock (sync)
            {
                if (status != enumRecStatus.Start)
                {
                    return;
                }
                status = enumRecStatus.Pause;
                s = session;
            }

            Post(() =>
            {
                if (s.Failed)
                {
                    return;
                }
                EndSegment(s);
                Raise(() => onPaused?.Invoke(s.ID, s.Watch.ElapsedMilliseconds));
            });
        }

        public static void Resume()
        {
            Session s;
            lock (sync)
            {
                if (status != enumRecStatus.Pause)
                {
                    return;
                }
                status = enumRecStatus.Start;
                s = session;
            }

            Post(() =>
            {
                if (s.Failed)
                {
                    return;
                }
                var error = BeginSegment(s);
                if (error != null)
                {
                    Fail(s, enumErrorCode.RecordFailed, error);
                    return;
                }
                Raise(() => onResume?.Invoke(s.ID));
            });
        }

        public static void Stop()
        {
            Stop(enumRecStopType.Normal);
        }

        internal static void Stop(enumRecStopType type)
        {
            Session s;
            lock (sync)
            {
                if (status == enumRecStatus.Stop)
                {
                    return;
                }
                status = enumRecStatus.Stop;
                s = session;
                session = null;
            }

            Post(() =>
            {
                if (s.Failed)
                {
                    return;
                }
                EndSegment(s);
                string error;
                var output = Join(s, out error);
                if (output == null)
                {
                    s.Failed = true;
                    Raise(() => onError?.Invoke(s.ID, enumErrorCode.OutputFailed, error));
                    return;
                }
                Raise(() => onStopping?.Invoke(s.ID, type, output, s.Watch.ElapsedMilliseconds));
            });
        }

        /// <summary>Waits until every queued command has run.</summary>
        internal static bool WaitIdle(int millisecondsTimeout)
        {
            Task last;
            lock (sync)
            {
                last = queue;
            }
            return last.Wait(millisecondsTimeout);
        }

        private static void Post(Action action)
        {
            lock (sync)
            {
                queue = queue.ContinueWith(t => action(), CancellationToken.None, TaskContinuationOptions.LongRunning, TaskScheduler.Default);
            }
        }

        private static void Raise(Action raise)
        {
            try
            {
                raise();
            }
            catch (Exception ex)
            {
                Trace.WriteLine("Recorder event handler failed: " + ex);
            }
        }

        private static void Begin(Session s)
        {
            if (string.IsNullOrEmpty(Environment.GetEnvironmentVariable("DISPLAY")))
            {
                Fail(s, enumErrorCode.NoDisplay, "No X display to record (DISPLAY is not set).");
                return;
            }

            string error;
            try
            {
                Directory.CreateDirectory(s.TempDir);
                error = BeginSegment(s);
            }
            catch (Exception ex)
            {
                error = ex.Message;
            }
            if (error != null)
            {
                Fail(s, enumErrorCode.StartFailed, error);
                return;
            }
            Raise(() => onStart?.Invoke(s.ID));
        }

        /// <summary>Ends the session after an error and reports it. Nothing is kept.</summary>
        private static void Fail(Session s, enumErrorCode code, string message)
        {
            lock (sync)
            {
                if (s.Failed)
                {
                    return;
                }
                s.Failed = true;
                if (session == s)
                {
                    session = null;
                    status = enumRecStatus.Stop;
                }
            }

            KillSegment(s);
            DeleteTemp(s);
            Raise(() => onError?.Invoke(s.ID, code, message));
        }

        /// <summary>
        /// Starts ffmpeg on a new segment file and waits for its first progress report.
        /// Returns null on success, else what ffmpeg said.
        /// </summary>
        private static string BeginSegment(Session s)
        {
            var file = Path.Combine(s.TempDir, $"seg{s.SegmentCount++:000}.mkv");
            var args = new StringBuilder("-y -hide_banner -loglevel error -nostats -progress pipe:1 -stats_period 0.2");
            args.Append(" -f x11grab -draw_mouse ").Append(RecordEnv.CaptureCursor ? "1" : "0");
            args.Append(" -framerate ").Append(RecorderConfig.FrameRate);
            args.Append(" -i ").Append(Environment.GetEnvironmentVariable("DISPLAY"));
            args.Append(" -vf \"scale=trunc(iw/2)*2:trunc(ih/2)*2\" -c:v libx264 -preset ultrafast -pix_fmt yuv420p");
            args.Append(" \"").Append(file).Append('"');

            var psi = new ProcessStartInfo(RecorderConfig.FFmpegPath, args.ToString())
            {
                UseShellExecute = false,
                CreateNoWindow = true,
                RedirectStandardInput = true,
                RedirectStandardOutput = true,
                RedirectStandardError = true
            };

            var started = new ManualResetEvent(false);
            var errors = new StringBuilder();
            var p = new Process { StartInfo = psi };
            Action exited = () =>
            {
                started.Set();
                lock (sync)
                {
                    if (s.Current != p)
                    {
                        return;
                    }
                }
                // ffmpeg ended while this segment was still being recorded.
                Post(() =>
                {
                    lock (sync)
                    {
                        if (s.Current != p)
                        {
                            return;
                        }
                    }
                    Fail(s, enumErrorCode.RecordFailed, ErrorText(errors, "ffmpeg stopped recording."));
                });
            };

            try
            {
                p.Start();
            }
            catch (Exception ex)
            {
                return "Cannot run ffmpeg: " + ex.Message;
            }
            // ffmpeg's output is read by threads of their own, not pool threads: it runs as long
            // as the recording, and Mono's pool then stalls the program's timers (the tray's blink).
            ReadLines(p.StandardOutput, line =>
            {
                if (line.StartsWith("progress="))
                {
                    started.Set();
                }
            }, () =>
            {
                p.WaitForExit();
                exited();
            });
            ReadLines(p.StandardError, line =>
            {
                lock (errors)
                {
                    errors.AppendLine(line);
                }
            }, () => { });

            if (!started.WaitOne(15000) || p.HasExited)
            {
                if (!p.HasExited)
                {
                    p.Kill();
                }
                p.WaitForExit();
                return ErrorText(errors, "ffmpeg did not start recording.");
            }

            lock (sync)
            {
                s.Current = p;
                s.CurrentFile = file;
            }
            s.Watch.Start();
            return null;
        }

        /// <summary>Hands each line of the stream on, on a thread of its own, then calls ended.</summary>
        private static void ReadLines(StreamReader reader, Action<string> line, Action ended)
        {
            new Thread(() =>
            {
                try
                {
                    string text;
                    while ((text = reader.ReadLine()) != null)
                    {
                        line(text);
                    }
                    ended();
                }
                catch (Exception ex) when (ex is IOException || ex is InvalidOperationException)
                {
                    // The segment was ended and its process let go meanwhile.
                }
            }) { IsBackground = true }.Start();
        }

        /// <summary>Asks ffmpeg to finish the current segment ('q') and keeps the file.</summary>
        private static void EndSegment(Session s)
        {
            Process p;
            lock (sync)
            {
                p = s.Current;
                s.Current = null;
            }
            if (p == null)
            {
                return;
            }

            s.Watch.Stop();
            try
            {
                p.StandardInput.Write('q');
                p.StandardInput.Flush();
            }
            catch (IOException)
            {
            }
            if (!p.WaitForExit(15000))
            {
                p.Kill();
                p.WaitForExit();
            }
            p.Dispose();

            if (File.Exists(s.CurrentFile) && new FileInfo(s.CurrentFile).Length > 0)
            {
                s.Segments.Add(s.CurrentFile);
            }
        }

        private static void KillSegment(Session s)
        {
            Process p;
            lock (sync)
            {
                p = s.Current;
                s.Current = null;
            }
            if (p != null && !p.HasExited)
            {
                try
                {
                    p.Kill();
                    p.WaitForExit();
                }
                catch (InvalidOperationException)
                {
                }
            }
        }

        /// <summary>Joins the segments into the output folder. Returns the file, or null.</summary>
        private static string Join(Session s, out string error)
        {
            error = null;
            try
            {
                if (s.Segments.Count == 0)
                {
                    error = "Nothing was recorded.";
                    return null;
                }

                var folder = RecorderConfig.OutputFolder;
                Directory.CreateDirectory(folder);
                var name = "Record_" + s.StartTime.ToString("yyyyMMdd_HHmmss");
                var output = Path.Combine(folder, name + ".mp4");
                for (var i = 2; File.Exists(output); i++)
                {
                    output = Path.Combine(folder, $"{name}_{i}.mp4");
                }

                var list = Path.Combine(s.TempDir, "list.txt");
                var lines = new List<string>();
                foreach (var segment in s.Segments)
                {
                    lines.Add("file '" + segment.Replace("'", "'\\''") + "'");
                }
                File.WriteAllLines(list, lines);

                var psi = new ProcessStartInfo(RecorderConfig.FFmpegPath,
                    $"-y -hide_banner -loglevel error -f concat -safe 0 -i \"{list}\" -c copy -movflags +faststart \"{output}\"")
                {
                    UseShellExecute = false,
                    CreateNoWindow = true,
                    RedirectStandardError = true
                };
                using (var p = Process.Start(psi))
                {
                    var stderr = p.StandardError.ReadToEnd();
                    p.WaitForExit();
                    if (p.ExitCode != 0 || !File.Exists(output))
                    {
                        error = string.IsNullOrWhiteSpace(stderr) ? "Joining the recording failed." : stderr.Trim();
                        return null;
                    }
                }
                return output;
            }
            catch (Exception ex)
            {
                error = ex.Message;
                return null;
            }
            finally
            {
                DeleteTemp(s);
            }
        }

        private static void DeleteTemp(Session s)
        {
            try
            {
                if (Directory.Exists(s.TempDir))
                {
                    Directory.Delete(s.TempDir, true);
                }
            }
            catch (IOException)
            {
            }
            catch (UnauthorizedAccessException)
            {
            }
        }

        private static string ErrorText(StringBuilder errors, string fallback)
        {
            lock (errors)
            {
                var text = errors.ToString().Trim();
                return text.Length == 0 ? fallback : text;
            }
        }

        private class Session
        {
            public Session(string id)
            {
                ID = id;
                StartTime = DateTime.Now;
                TempDir = Path.Combine(Path.GetTempPath(), "zvrec_" + Guid.NewGuid().ToString("N"));
            }

            public string ID { get; }
            public DateTime StartTime { get; }
            public string TempDir { get; }
            public List<string> Segments { get; } = new List<string>();
            public Stopwatch Watch { get; } = new Stopwatch();
            public Process Current { get; set; }
            public string CurrentFile { get; set; }
            public int SegmentCount { get; set; }
            public bool Failed { get; set; }
        }
    }
}
