/*
 * Builds a small topmost tool window with the elapsed time, a pause/resume button and a stop
 * button. A 250 ms timer polls Rec.Status and RecordProcessor.ElapsedText. When the recording
 * stops the window hides but is not disposed, and a user close becomes a hide, so
 * RecordProcessor.ShowToolbar can show the same instance again.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using Zenvitor.CommUtilities;
using Zenvitor.Utils.Record;

namespace Zenvitor.VideoDownloadCapture.Recording
{
    /// <summary>
    /// The small always-on-top recording toolbar that RecordProcessor.ShowToolbar shows: the time
    /// recorded, pause/resume and stop. It follows the recorder by polling and hides itself when
    /// the recording ends; closing it only hides it.
    /// </summary>
    public class RecordToolbar : Form
    {
        private readonly Label lblTime = new Label();
        private readonly Button btnPause = new Button();
        private readonly Button btnStop = new Button();
        private readonly Timer timer = new Timer();

        public RecordToolbar()
        {
            Name = "RecordToolbar";
            Text = App.Name;
            FormBorderStyle = FormBorderStyle.FixedToolWindow;
            TopMost = true;
            ShowInTaskbar = false;
            MaximizeBox = MinimizeBox = false;
            StartPosition = FormStartPosition.Manual;
            ClientSize = new Size(400, 44);
            var area = Screen.PrimaryScreen.WorkingArea;
            // Centred across the primary screen's working area, 8 pixels below its top; Width
            // includes the window frame, so it is used rather than ClientSize.
            Location = new Point(area.Left + (area.Width - Width) / 2, area.Top + 8);

            lblTime.Font = new Font("Arial", 14F, FontStyle.Bold);
            lblTime.ForeColor = Color.FromArgb(230, 60, 60);
            lblTime.TextAlign = ContentAlignment.MiddleLeft;
            // Fixed layout in the 400-wide client: label from 8 to 112, pause from 116 to 256,
            // stop from 262 to 392.
            lblTime.SetBounds(8, 6, 104, 32);
            btnPause.SetBounds(116, 6, 140, 32);
            btnStop.SetBounds(262, 6, 130, 32);
            // PauseOrResume acts only in the Start or Pause state.
            btnPause.Click += (s, e) => RecordProcessor.PauseOrResume();
            btnStop.Click += (s, e) => RecordProcessor.StopRecording();
            Controls.AddRange(new Control[] { lblTime, btnPause, btnStop });

            timer.Interval = 250;
            timer.Tick += (s, e) => UpdateState();
            // One update before the timer starts, so the labels have text when the window is first
            // shown.
            UpdateState();
            timer.Start();
        }

        private void UpdateState()
        {
            var status = Rec.Status;
            if (status == enumRecStatus.Stop)
            {
                // Only hides; nothing in this class shows the window again.
                Hide();
                return;
            }
            lblTime.Text = RecordProcessor.ElapsedText;
            btnPause.Text = status == enumRecStatus.Pause ? Lang.Get("rec_record_Resume") : Lang.Get("rec_record_Pause");
            btnStop.Text = Lang.Get("stop");
        }

        protected override void OnFormClosing(FormClosingEventArgs e)
        {
            if (e.CloseReason == CloseReason.UserClosing)
            {
                // Cancelling a user close keeps the instance alive for reuse; other close reasons,
                // such as shutdown, close it for real.
                e.Cancel = true;
                Hide();
                return;
            }
            base.OnFormClosing(e);
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                // Disposing the timer ends the polling along with the form.
                timer.Dispose();
            }
            base.Dispose(disposing);
        }
    }
}
