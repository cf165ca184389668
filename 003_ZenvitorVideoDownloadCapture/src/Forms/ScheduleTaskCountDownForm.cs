/*
 * Shows a topmost countdown of secondsLeft seconds, one tick a second; at zero it closes and
 * either quits the program through VDCMainForm.QuitApp or, for any other task, only logs it.
 */
using System.Windows.Forms;
using log4net;
using Zenvitor.CommUtilities;

namespace Zenvitor.VideoDownloadCapture
{
    /// <summary>
    /// Countdown before the after-download action. Quit ends the program; the power actions
    /// (shutdown, sleep, lock) are only logged here.
    /// </summary>
    public class ScheduleTaskCountDownForm : DialogForm
    {
        private static readonly ILog log = LogManager.GetLogger(typeof(ScheduleTaskCountDownForm));
        private readonly Timer timer = new Timer { Interval = 1000 };
        private int secondsLeft = 30;

        public ScheduleTaskCountDownForm(DownloadFinishTask task)
        {
            StartPosition = FormStartPosition.Manual;
            TopMost = true;
            var label = AddLabel("");
            AddButton(Lang.Get("cancel"), DialogResult.Cancel).Click += (s, e) => Close();
            // The message key is built from the task's lowercased name, so Quit reads
            // "finish_task_quit"; the first text shows 30.
            label.Text = string.Format(Lang.Get("finish_task_countdown"), Lang.Get("finish_task_" + task.ToString().ToLower()), secondsLeft);
            timer.Tick += (s, e) =>
            {
                // Pre-decrement: the first tick shows 29 and the thirtieth tick reaches 0.
                label.Text = string.Format(Lang.Get("finish_task_countdown"), Lang.Get("finish_task_" + task.ToString().ToLower()), --secondsLeft);
                if (secondsLeft > 0)
                    return;
                // Stopping first keeps a later tick from running the task again with secondsLeft
                // below zero.
                timer.Stop();
                Close();
                if (task == DownloadFinishTask.Quit)
                    VDCMainForm.QuitApp();
                else
                    log.InfoFormat("After downloads: {0}.", task);
            };
            timer.Start();
        }

        protected override void Dispose(bool disposing)
        {
            // The form owns the timer and disposes it with itself.
            if (disposing) timer.Dispose();
            base.Dispose(disposing);
        }
    }
}
