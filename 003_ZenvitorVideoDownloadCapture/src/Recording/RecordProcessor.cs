using System;
using System.Diagnostics;
using Zenvitor.Utils.Record;

namespace Zenvitor.VideoDownloadCapture.Recording
{
    /// <summary>
    /// The product's recording controller over the recorder engine (Rec). The Record page, the
    /// tray menu, the recording toolbar and the hotkeys all go through it. It keeps the time
    /// recorded so far (pauses excluded) and the toolbar window.
    /// </summary>
    public static class RecordProcessor
    {
        private static readonly Stopwatch elapsed = new Stopwatch();
        private static RecordToolbar toolbar;

        static RecordProcessor()
        {
            Rec.onStart += identify => elapsed.Restart();
            Rec.onPaused += (sessionID, millisecond) => elapsed.Stop();
            Rec.onResume += sessionID => elapsed.Start();
            Rec.onStopping += (sessionID, stopType, outputFile, millisecond) => elapsed.Stop();
            Rec.onError += (identify, errorCode, message) => elapsed.Stop();
        }

        public static bool IsRecording
        {
            get { return Rec.Status != enumRecStatus.Stop; }
        }

        /// <summary>
        /// The toolbar belongs to a running recording.
        /// </summary>
        public static bool CanShowToolbar
        {
            get { return IsRecording; }
        }

        /// <summary>
        /// Time recorded in the current (or last) recording, pauses excluded, as hh:mm:ss.
        /// </summary>
        public static string ElapsedText
        {
            get
            {
                var time = elapsed.Elapsed;
                return string.Format("{0:00}:{1:00}:{2:00}", (int)time.TotalHours, time.Minutes, time.Seconds);
            }
        }

        /// <summary>
        /// Starts recording the screen with the recorder's settings; does nothing while a
        /// recording runs.
        /// </summary>
        public static void QuickRecord()
        {
            if (IsRecording)
            {
                return;
            }
            elapsed.Reset();
            Rec.Start(Guid.NewGuid().ToString("N"));
        }

        public static void StopRecording()
        {
            Rec.Stop();
        }

        public static void PauseOrResume()
        {
            if (Rec.Status == enumRecStatus.Start)
            {
                PauseRecording();
            }
            else if (Rec.Status == enumRecStatus.Pause)
            {
                ResumeRecording();
            }
        }

        public static void PauseRecording()
        {
            Rec.Pause();
        }

        public static void ResumeRecording()
        {
            Rec.Resume();
        }

        public static void ShowOrHideToolbar()
        {
            ShowToolbar(!ToolbarVisible);
        }

        /// <summary>
        /// Shows the toolbar (only while recording) or hides it. Called on the UI thread.
        /// </summary>
        public static void ShowToolbar(bool show)
        {
            if (!show)
            {
                if (ToolbarVisible)
                {
                    toolbar.Hide();
                }
                return;
            }

            if (!CanShowToolbar)
            {
                return;
            }
            if (toolbar == null || toolbar.IsDisposed)
            {
                toolbar = new RecordToolbar();
            }
            toolbar.Show();
            toolbar.Activate();
        }

        internal static bool ToolbarVisible
        {
            get { return toolbar != null && !toolbar.IsDisposed && toolbar.Visible; }
        }
    }
}
