/*
 * The constructor lays out one row per setting in a three-column table, fills every control from
 * AppSettings through ReadSettings and selects the requested page. Closing with OK is refused
 * while the folder box is blank; otherwise WriteSettings stores every control back into
 * AppSettings. The audio format list and the hotkey boxes are enabled only while the Audio option
 * and the hotkey checkbox are checked.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using Zenvitor.CommUtilities;

namespace Zenvitor.VideoDownloadCapture
{
    /// <summary>
    /// The settings dialog. Its General page edits the settings the program reads: output folder,
    /// video or audio output and the audio format, the action after downloads, default-browser
    /// detection, what closing the window does, and the recording hotkeys. OK stores them in
    /// AppSettings and saves. Over the main window, its hotkeys are let go while the dialog is open
    /// (so they can be typed) and registered again when it closes.
    /// </summary>
    public class OptionsForm : DialogForm
    {
        public enum PageIndex
        {
            General,
        }

        /// <summary>
        /// Order matters: ReadSettings selects by index in this list and falls back to index 0,
        /// mp3, for a format not in it.
        /// </summary>
        public static readonly string[] AudioFormats = { "mp3", "m4a", "aac", "wav", "flac", "ogg" };

        private readonly TabControl tabs = new TabControl { Name = "tabs" };
        /// <summary>
        /// The three columns hold a label, a control and an optional extra such as the Browse
        /// button.
        /// </summary>
        private readonly TableLayoutPanel general = new TableLayoutPanel { ColumnCount = 3, AutoSize = true, Dock = DockStyle.Fill, Padding = new Padding(8) };
        private readonly TextBox tbOutputDir = new TextBox { Name = "tbOutputDir", Width = 320 };
        private readonly RadioButton rbVideo = new RadioButton { Name = "rbVideo", AutoSize = true };
        private readonly RadioButton rbAudio = new RadioButton { Name = "rbAudio", AutoSize = true };
        private readonly ComboBox cbAudioFormat = new ComboBox { Name = "cbAudioFormat", DropDownStyle = ComboBoxStyle.DropDownList, Width = 80 };
        private readonly ComboBox cbFinishTask = new ComboBox { Name = "cbFinishTask", DropDownStyle = ComboBoxStyle.DropDownList, Width = 200 };
        private readonly CheckBox chkBrowserDetect = new CheckBox { Name = "chkBrowserDetect", AutoSize = true };
        private readonly CheckBox chkConfirmOnClose = new CheckBox { Name = "chkConfirmOnClose", AutoSize = true };
        private readonly CheckBox chkCloseToTray = new CheckBox { Name = "chkCloseToTray", AutoSize = true };
        private readonly CheckBox chkHotkeys = new CheckBox { Name = "chkHotkeys", AutoSize = true };
        private readonly HotkeyBox hkRecStart = new HotkeyBox { Name = "hkRecStart" };
        private readonly HotkeyBox hkRecStop = new HotkeyBox { Name = "hkRecStop" };
        private readonly HotkeyBox hkRecPauseResume = new HotkeyBox { Name = "hkRecPauseResume" };
        private readonly HotkeyBox hkRecToolbar = new HotkeyBox { Name = "hkRecToolbar" };

        public OptionsForm(PageIndex page)
        {
            Text = Lang.Get("settings");
            var browse = new Button { Text = Lang.Get("options_browse"), AutoSize = true };
            browse.Click += (s, e) => BrowseOutputDir();
            AddRow(Lang.Get("options_output_folder"), tbOutputDir, browse);
            AddRow(Lang.Get("options_output_as"), Flow(rbVideo, rbAudio, cbAudioFormat));
            AddRow(Lang.Get("options_finish_task"), cbFinishTask);
            AddRow("", chkBrowserDetect);
            AddRow("", chkConfirmOnClose);
            AddRow("", chkCloseToTray);
            AddRow("", chkHotkeys);
            AddRow(Lang.Get("options_hotkey_start"), hkRecStart);
            AddRow(Lang.Get("options_hotkey_stop"), hkRecStop);
            AddRow(Lang.Get("options_hotkey_pause"), hkRecPauseResume);
            AddRow(Lang.Get("options_hotkey_toolbar"), hkRecToolbar);

            rbVideo.Text = Lang.Get("video");
            rbAudio.Text = Lang.Get("audio");
            chkBrowserDetect.Text = Lang.Get("options_browser_detect");
            chkConfirmOnClose.Text = Lang.Get("options_confirm_close");
            chkCloseToTray.Text = Lang.Get("close_to_tray");
            chkHotkeys.Text = Lang.Get("options_hotkeys");
            cbAudioFormat.Items.AddRange(AudioFormats);
            // Items follow the DownloadFinishTask values 0 to 4, so SelectedIndex equals the
            // stored int; each text key is built from the name, e.g. options_finish_shutdown.
            foreach (DownloadFinishTask task in Enum.GetValues(typeof(DownloadFinishTask)))
                cbFinishTask.Items.Add(Lang.Get("options_finish_" + task.ToString().ToLower()));
            rbAudio.CheckedChanged += (s, e) => cbAudioFormat.Enabled = rbAudio.Checked;
            chkHotkeys.CheckedChanged += (s, e) => hkRecStart.Enabled = hkRecStop.Enabled = hkRecPauseResume.Enabled = hkRecToolbar.Enabled = chkHotkeys.Checked;

            var generalPage = new TabPage(Lang.Get("options_general")) { AutoSize = true, BackColor = Color.White };
            generalPage.Controls.Add(general);
            tabs.TabPages.Add(generalPage);
            // The tab control is sized from the table's preferred size plus room for the tab strip
            // and borders.
            tabs.Size = general.GetPreferredSize(Size.Empty) + new Size(24, 48);
            // PageIndex values are tab indexes, with General at 0.
            tabs.SelectedIndex = (int)page;
            Body.Controls.Add(tabs);
            CancelButton = AddButton(Lang.Get("cancel"), DialogResult.Cancel);
            AcceptButton = AddButton(Lang.Get("ok"), DialogResult.OK);
            ReadSettings();
        }

        public static void ShowForm(IWin32Window owner, PageIndex page)
        {
            using (var form = new OptionsForm(page))
                form.ShowDialog(owner);
        }

        private void ReadSettings()
        {
            tbOutputDir.Text = AppSettings.DownloadOutputDir;
            // An output type of 1 means audio; any other value shows video.
            rbAudio.Checked = AppSettings.DownloadOutputType == 1;
            rbVideo.Checked = !rbAudio.Checked;
            cbAudioFormat.Enabled = rbAudio.Checked;
            // The stored format is compared in lowercase, so "MP3" selects mp3.
            var format = Array.IndexOf(AudioFormats, (AppSettings.DownloadAudioFormat ?? "").ToLower());
            cbAudioFormat.SelectedIndex = format < 0 ? 0 : format;
            // A stored value outside the enum, such as 7, shows None.
            cbFinishTask.SelectedIndex = Enum.IsDefined(typeof(DownloadFinishTask), AppSettings.DownloadFinishTask) ? AppSettings.DownloadFinishTask : 0;
            chkBrowserDetect.Checked = AppSettings.DownloadDefaultBrowerDetect;
            chkConfirmOnClose.Checked = AppSettings.ConfirmOnClose;
            chkCloseToTray.Checked = AppSettings.CloseToTray;
            chkHotkeys.Checked = AppSettings.HotkeyEnabled;
            hkRecStart.Keys = AppSettings.HotkeyRecStart;
            hkRecStop.Keys = AppSettings.HotkeyRecStop;
            hkRecPauseResume.Keys = AppSettings.HotkeyRecPauseResume;
            hkRecToolbar.Keys = AppSettings.HotkeyRecToolbarShowHide;
            // This is set here as well because setting Checked to its current value doesn't raise
            // CheckedChanged.
            hkRecStart.Enabled = hkRecStop.Enabled = hkRecPauseResume.Enabled = hkRecToolbar.Enabled = chkHotkeys.Checked;
        }

        private void WriteSettings()
        {
            // The folder is trimmed; OnFormClosing has already refused a blank one.
            AppSettings.DownloadOutputDir = tbOutputDir.Text.Trim();
            AppSettings.DownloadOutputType = rbAudio.Checked ? 1 : 0;
            // This is always one of AudioFormats, since ReadSettings selects an index and the
            // drop-down list can't be typed into.
            AppSettings.DownloadAudioFormat = (string)cbAudioFormat.SelectedItem;
            // The index is stored as the DownloadFinishTask int value.
            AppSettings.DownloadFinishTask = cbFinishTask.SelectedIndex;
            AppSettings.DownloadDefaultBrowerDetect = chkBrowserDetect.Checked;
            AppSettings.ConfirmOnClose = chkConfirmOnClose.Checked;
            AppSettings.CloseToTray = chkCloseToTray.Checked;
            AppSettings.HotkeyEnabled = chkHotkeys.Checked;
            AppSettings.HotkeyRecStart = hkRecStart.Keys;
            AppSettings.HotkeyRecStop = hkRecStop.Keys;
            AppSettings.HotkeyRecPauseResume = hkRecPauseResume.Keys;
            AppSettings.HotkeyRecToolbarShowHide = hkRecToolbar.Keys;
            AppSettings.Save();
        }

        protected override void OnShown(EventArgs e)
        {
            base.OnShown(e);
            // The hotkeys are unregistered while the dialog is open, so pressing one in a
            // HotkeyBox records it instead of firing its action.
            if (Owner is VDCMainForm)
                HotkeyHelper.UnRegisterHotkeys();
        }

        protected override void OnFormClosing(FormClosingEventArgs e)
        {
            base.OnFormClosing(e);
            if (DialogResult == DialogResult.OK)
            {
                // A blank folder keeps the dialog open before anything is saved, and returns
                // before the hotkeys are registered again.
                if (string.IsNullOrEmpty(tbOutputDir.Text.Trim()))
                {
                    e.Cancel = true;
                    tbOutputDir.Focus();
                    return;
                }
                WriteSettings();
            }
            // True when the keys failed and the user wants to choose others: the dialog stays.
            if (Owner is VDCMainForm && VDCMainForm.UpdateHotkeys() && DialogResult == DialogResult.OK)
                e.Cancel = true;
        }

        private void BrowseOutputDir()
        {
            // The folder browser starts at the folder already typed.
            using (var dialog = new FolderBrowserDialog { SelectedPath = tbOutputDir.Text })
            {
                if (dialog.ShowDialog(this) == DialogResult.OK)
                    tbOutputDir.Text = dialog.SelectedPath;
            }
        }

        private void AddRow(string label, Control control, Control extra = null)
        {
            // Each row takes three cells; a control without an extra spans two columns, so the
            // next row starts on a new line.
            general.Controls.Add(new Label { Text = label, AutoSize = true, Anchor = AnchorStyles.Left });
            general.Controls.Add(control);
            if (extra != null)
                general.Controls.Add(extra);
            else
                general.SetColumnSpan(control, 2);
        }

        private static Control Flow(params Control[] controls)
        {
            // Turning off wrapping keeps the grouped controls on one line.
            var flow = new FlowLayoutPanel { AutoSize = true, WrapContents = false, Margin = Padding.Empty };
            flow.Controls.AddRange(controls);
            return flow;
        }

        /// <summary>
        /// Shows a key with its modifiers (e.g. "Ctrl+F7") and takes the next one typed; Delete or
        /// Backspace clears it.
        /// </summary>
        private class HotkeyBox : TextBox
        {
            private Keys keys;

            public HotkeyBox()
            {
                Width = 160;
                // The box is read-only so typed characters never enter the text; only the Keys
                // setter changes it.
                ReadOnly = true;
                BackColor = SystemColors.Window;
                // Turning off the built-in edit shortcuts such as Ctrl+C lets those keys be
                // recorded too.
                ShortcutsEnabled = false;
            }

            public Keys Keys
            {
                get { return keys; }
                // None shows empty text; any other value is rendered by KeysConverter.
                set { keys = value; Text = value == Keys.None ? "" : new KeysConverter().ConvertToString(value); }
            }

            protected override void OnKeyDown(KeyEventArgs e)
            {
                // Every key press is consumed, so nothing reaches the text box itself.
                e.Handled = e.SuppressKeyPress = true;
                // Delete or Backspace clears the key. A lone Ctrl, Shift or Alt is ignored, so
                // holding a modifier waits for the main key. KeyData then keeps the modifiers, so
                // Ctrl+F7 is stored as F7 | Control.
                if (e.KeyCode == Keys.Delete || e.KeyCode == Keys.Back)
                    Keys = Keys.None;
                else if (e.KeyCode != Keys.ControlKey && e.KeyCode != Keys.ShiftKey && e.KeyCode != Keys.Menu)
                    Keys = e.KeyData;
            }
        }
    }
}
