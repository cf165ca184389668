/*
 * Shows, twice a second, whether the recorder is recording or paused, together with the elapsed
 * time, and shows nothing while it is stopped. The timer starts in the constructor and runs until
 * Clear stops it; Dispose releases it.
 */
using System.Drawing;
using System.Windows.Forms;
using Zenvitor.CommUtilities;
using Zenvitor.Utils.Record;
using Zenvitor.VideoDownloadCapture.Recording;

namespace Zenvitor.VideoDownloadCapture.Controls
{
    /// <summary>
    /// The Record page's status strip: whether a recording runs or is paused, and its time.
    /// </summary>
    public class RecordStatusBar : UserControl
    {
        private readonly Label lblStatus = new Label();
        private readonly Timer timer = new Timer();

        public RecordStatusBar()
        {
            lblStatus.Dock = DockStyle.Fill;
            lblStatus.TextAlign = ContentAlignment.MiddleLeft;
            lblStatus.Padding = new Padding(12, 0, 0, 0);
            lblStatus.ForeColor = Color.FromArgb(102, 102, 102);
            Controls.Add(lblStatus);

            timer.Interval = 500;
            timer.Tick += (s, e) => UpdateStatus();
            timer.Start();
        }

        private void UpdateStatus()
        {
            var status = Rec.Status;
            if (status == enumRecStatus.Stop)
            {
                lblStatus.Text = "";
                return;
            }
            // Any status other than Stop or Pause is shown as recording.
            var text = status == enumRecStatus.Pause ? Lang.Get("rec_status_Paused") : Lang.Get("rec_status_Recording");
            lblStatus.Text = text + "  " + RecordProcessor.ElapsedText;
        }

        /// <summary>
        /// Stops following the recorder (the main window is closing).
        /// </summary>
        public void Clear()
        {
            // Nothing restarts the timer, so after Clear the label stays empty even if a recording
            // begins.
            timer.Stop();
            lblStatus.Text = "";
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                // The timer is not a child control, so it is released here.
                timer.Dispose();
            }
            base.Dispose(disposing);
        }
    }
}
