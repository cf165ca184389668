/*
 * Drives the recorder from three buttons and shows its state, elapsed time, output folder and the
 * MP4 files in that folder. Each button calls RecordProcessor and then refreshes at once, and a
 * 250 ms timer keeps the controls in step with Rec.Status between clicks. Recorder callbacks are
 * posted to the UI thread before they touch controls. OnFormLoad must run to create the handle,
 * subscribe to events and start the timer; OnFormClosing undoes those steps.
 */
using System;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Zenvitor.CommUtilities;
using Zenvitor.Utils.Record;
using Zenvitor.Utils.ScreenRecorder;
using Zenvitor.VideoDownloadCapture.Recording;

namespace Zenvitor.VideoDownloadCapture.Controls
{
    /// <summary>
    /// The Record page: start, pause/resume and stop through RecordProcessor, the time recorded,
    /// and the recordings in the recorder's output folder (newest first).
    /// </summary>
    public class RecordTabPage : MainTabPage
    {
        private readonly Button btnStart = new Button();
        private readonly Button btnPause = new Button();
        private readonly Button btnStop = new Button();
        private readonly Label lblTime = new Label();
        private readonly Label lblState = new Label();
        private readonly Label lblFolder = new Label();
        private readonly ListView lvRecordings = new ListView();
        private readonly Timer timer = new Timer();
        /// <summary>
        /// Last error text reported by the recorder. It is set only on the UI thread, cleared by
        /// the Start button and shown only while the status is Stop.
        /// </summary>
        private string errorMessage;

        public RecordTabPage()
        {
            var top = new Panel { Dock = DockStyle.Top, Height = 130 };
            btnStart.SetBounds(30, 24, 170, 40);
            btnPause.SetBounds(210, 24, 170, 40);
            btnStop.SetBounds(390, 24, 170, 40);
            // Clearing the old error before starting keeps it from reappearing when the new
            // recording stops. Each handler calls UpdateState so the buttons change without
            // waiting for a timer tick.
            btnStart.Click += (s, e) => { errorMessage = null; RecordProcessor.QuickRecord(); UpdateState(); };
            btnPause.Click += (s, e) => { RecordProcessor.PauseOrResume(); UpdateState(); };
            btnStop.Click += (s, e) => { RecordProcessor.StopRecording(); UpdateState(); };
            lblTime.Font = new Font("Arial", 20F, FontStyle.Bold);
            lblTime.ForeColor = Color.FromArgb(64, 64, 64);
            lblTime.SetBounds(590, 24, 160, 40);
            lblTime.TextAlign = ContentAlignment.MiddleLeft;
            lblState.SetBounds(30, 72, 900, 24);
            lblFolder.SetBounds(30, 98, 900, 24);
            lblState.ForeColor = lblFolder.ForeColor = Color.FromArgb(102, 102, 102);
            top.Controls.AddRange(new Control[] { btnStart, btnPause, btnStop, lblTime, lblState, lblFolder });

            lvRecordings.Dock = DockStyle.Fill;
            lvRecordings.View = View.Details;
            lvRecordings.FullRowSelect = true;
            lvRecordings.Columns.Add("", 480);
            lvRecordings.Columns.Add("", 120, HorizontalAlignment.Right);
            lvRecordings.Columns.Add("", 180);

            // The list is added before the top panel so the panel docks first and the list fills
            // the rest.
            Controls.Add(lvRecordings);
            Controls.Add(top);

            timer.Interval = 250;
            // The timer is started only in OnFormLoad, after the handle exists and the texts are
            // loaded.
            timer.Tick += (s, e) => UpdateState();
        }

        public override void OnFormLoad()
        {
            // The engine reports on its own thread; BeginInvoke needs the handle.
            CreateHandle();
            Rec.onStopping += OnRecStopping;
            Rec.onError += OnRecError;
            LangHelper.LanguageChanged += LoadTexts;
            LoadTexts();
            // Passing null selects no row, since no file path compares equal to null.
            LoadRecordings(null);
            timer.Start();
        }

        public override void OnFormClosing()
        {
            // Stopping the timer and removing the handlers keeps the recorder and language events
            // from calling into this page after the form closes.
            timer.Stop();
            Rec.onStopping -= OnRecStopping;
            Rec.onError -= OnRecError;
            LangHelper.LanguageChanged -= LoadTexts;
        }

        private void OnRecStopping(string sessionID, enumRecStopType stopType, string outputFile, long millisecond)
        {
            // The stopped recording's path is passed on so that the rebuilt list selects it.
            Post(() => LoadRecordings(outputFile));
        }

        private void OnRecError(string identify, enumErrorCode errorCode, string message)
        {
            Post(() => { errorMessage = message; UpdateState(); });
        }

        private void Post(MethodInvoker action)
        {
            // BeginInvoke would throw without a handle, so actions that arrive before OnFormLoad
            // or after disposal are dropped.
            if (IsHandleCreated && !IsDisposed)
            {
                BeginInvoke(action);
            }
        }

        private void LoadTexts()
        {
            btnStart.Text = Lang.Get("rec_record_Start");
            btnStop.Text = Lang.Get("stop");
            lvRecordings.Columns[0].Text = Lang.Get("rec_col_name");
            lvRecordings.Columns[1].Text = Lang.Get("rec_col_size");
            lvRecordings.Columns[2].Text = Lang.Get("rec_col_date");
            // The state label and the pause button texts also depend on the language, so they are
            // refreshed here.
            UpdateState();
        }

        private void UpdateState()
        {
            var status = Rec.Status;
            btnStart.Enabled = status == enumRecStatus.Stop;
            btnPause.Enabled = btnStop.Enabled = status != enumRecStatus.Stop;
            // While paused, the same button is labelled Resume; in every other state it is
            // labelled Pause.
            btnPause.Text = status == enumRecStatus.Pause ? Lang.Get("rec_record_Resume") : Lang.Get("rec_record_Pause");
            lblTime.Text = RecordProcessor.ElapsedText;
            if (status == enumRecStatus.Start)
            {
                lblState.Text = Lang.Get("rec_status_Recording");
            }
            else if (status == enumRecStatus.Pause)
            {
                lblState.Text = Lang.Get("rec_status_Paused");
            }
            else
            {
                // An error is shown only in the Stop state, as the error label followed by the
                // recorder's message; a later Start click clears it.
                lblState.Text = errorMessage == null ? Lang.Get("rec_status_Ready") : Lang.Get("rec_status_Error") + " " + errorMessage;
            }
            lblFolder.Text = Lang.Get("rec_output_folder") + " " + RecorderConfig.OutputFolder;
        }

        /// <summary>
        /// Lists the videos in the output folder, newest first, and selects the given one.
        /// </summary>
        private void LoadRecordings(string select)
        {
            lvRecordings.BeginUpdate();
            lvRecordings.Items.Clear();
            var folder = new DirectoryInfo(RecorderConfig.OutputFolder);
            if (folder.Exists)
            {
                // Only files matching *.mp4 are listed, unlike the Library page, which lists every
                // file.
                foreach (var file in folder.GetFiles("*.mp4").OrderByDescending(f => f.LastWriteTime))
                {
                    var item = new ListViewItem(new[] { file.Name, (file.Length / 1024.0).ToString("#,0.0") + " KB", file.LastWriteTime.ToString("yyyy-MM-dd HH:mm:ss") });
                    item.Tag = file.FullName;
                    // Full paths are compared ordinally, so a path that differs only in letter
                    // case selects nothing.
                    item.Selected = string.Equals(file.FullName, select, StringComparison.Ordinal);
                    lvRecordings.Items.Add(item);
                }
            }
            lvRecordings.EndUpdate();
            UpdateState();
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                timer.Dispose();
            }
            base.Dispose(disposing);
        }
    }
}
