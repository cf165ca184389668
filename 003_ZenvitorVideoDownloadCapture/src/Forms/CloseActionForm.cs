using System;
using System.Windows.Forms;
using Zenvitor.CommUtilities;

namespace Zenvitor.VideoDownloadCapture
{
    /// <summary>
    /// Asked on closing the main window: hide to the tray or exit. OK stores the choice in
    /// AppSettings.CloseToTray, and "do not ask again" turns ConfirmOnClose off.
    /// </summary>
    public class CloseActionForm : DialogForm
    {
        private readonly RadioButton rbTray = new RadioButton { AutoSize = true };
        private readonly RadioButton rbExit = new RadioButton { AutoSize = true };
        private readonly CheckBox cbDontAsk = new CheckBox { AutoSize = true };

        public CloseActionForm()
        {
            AddLabel(Lang.Get("close_ask"));
            rbTray.Text = Lang.Get("close_to_tray");
            rbExit.Text = Lang.Get("close_exit_program");
            cbDontAsk.Text = Lang.Get("close_dont_ask");
            rbTray.Checked = AppSettings.CloseToTray;
            rbExit.Checked = !AppSettings.CloseToTray;
            Body.Controls.AddRange(new Control[] { rbTray, rbExit, cbDontAsk });
            AddButton(Lang.Get("cancel"), DialogResult.Cancel);
            AcceptButton = AddButton(Lang.Get("ok"), DialogResult.OK);
        }

        protected override void OnFormClosed(FormClosedEventArgs e)
        {
            base.OnFormClosed(e);
            if (DialogResult == DialogResult.OK)
            {
                AppSettings.CloseToTray = rbTray.Checked;
                AppSettings.ConfirmOnClose = !cbDontAsk.Checked;
            }
        }
    }
}
