// Stand-in for the maker's Zenvitor.CommUtilities.MessageBoxForm: the styled message box, with an
// optional check box whose state is handed back to the caller.
using System.Drawing;
using System.Windows.Forms;

namespace Zenvitor.CommUtilities
{
    public class MessageBoxForm : Form
    {
        private readonly CheckBox checkBox;

        private MessageBoxForm(string text, string caption, MessageBoxButtons buttons, MessageBoxIcon icon, bool showCheckBox, bool isChecked)
        {
            Name = "MessageBoxForm";
            Text = caption ?? "";
            FormBorderStyle = FormBorderStyle.FixedDialog;
            MaximizeBox = MinimizeBox = false;
            ShowInTaskbar = false;
            Font = Fonts.Font12;

            var layout = new TableLayoutPanel { AutoSize = true, AutoSizeMode = AutoSizeMode.GrowAndShrink, ColumnCount = 2, Padding = DpiHelper.GetScaledPadding(16, 16, 16, 12) };
            var systemIcon = GetIcon(icon);
            if (systemIcon != null)
                layout.Controls.Add(new PictureBox { Image = systemIcon.ToBitmap(), SizeMode = PictureBoxSizeMode.AutoSize, Margin = DpiHelper.GetScaledPadding(0, 0, 12, 0) }, 0, 0);
            var label = new Label { Text = text ?? "", AutoSize = true, MaximumSize = new Size(DpiHelper.GetScaledValue(480, ScaleXY.X), 0) };
            layout.Controls.Add(label, 1, 0);
            if (showCheckBox)
            {
                checkBox = new CheckBox { Text = Lang.GetOrDefault("msgbox_show_again", "Show this message again"), Checked = isChecked, AutoSize = true, Margin = DpiHelper.GetScaledPadding(0, 12, 0, 0) };
                layout.Controls.Add(checkBox, 1, 1);
            }
            var buttonPanel = new FlowLayoutPanel { AutoSize = true, FlowDirection = FlowDirection.RightToLeft, Anchor = AnchorStyles.Right, Margin = DpiHelper.GetScaledPadding(0, 12, 0, 0) };
            var results = GetResults(buttons);
            for (int i = results.Length - 1; i >= 0; i--)
            {
                var button = new Button { Text = GetButtonText(results[i]), DialogResult = results[i], AutoSize = true };
                buttonPanel.Controls.Add(button);
                if (i == 0) AcceptButton = button;
            }
            layout.Controls.Add(buttonPanel, 1, 2);
            Controls.Add(layout);
            ClientSize = layout.GetPreferredSize(Size.Empty);
            if (results.Length == 1) CancelButton = (IButtonControl)AcceptButton;
        }

        public static DialogResult Show(string text, string caption, MessageBoxButtons buttons, MessageBoxIcon icon)
        {
            bool isChecked = false;
            return Show(null, text, caption, buttons, icon, false, ref isChecked);
        }

        /// <summary>
        /// When showCheckBox is set, the box starts as isChecked and its final state is returned
        /// in isChecked.
        /// </summary>
        public static DialogResult Show(IWin32Window owner, string text, string caption, MessageBoxButtons buttons, MessageBoxIcon icon, bool showCheckBox, ref bool isChecked)
        {
            using (var form = new MessageBoxForm(text, caption, buttons, icon, showCheckBox, isChecked))
            {
                form.StartPosition = owner != null ? FormStartPosition.CenterParent : FormStartPosition.CenterScreen;
                var result = form.ShowDialog(owner);
                if (showCheckBox)
                    isChecked = form.checkBox.Checked;
                return result;
            }
        }

        private static DialogResult[] GetResults(MessageBoxButtons buttons)
        {
            switch (buttons)
            {
                case MessageBoxButtons.OKCancel: return new[] { DialogResult.OK, DialogResult.Cancel };
                case MessageBoxButtons.YesNo: return new[] { DialogResult.Yes, DialogResult.No };
                case MessageBoxButtons.YesNoCancel: return new[] { DialogResult.Yes, DialogResult.No, DialogResult.Cancel };
                case MessageBoxButtons.RetryCancel: return new[] { DialogResult.Retry, DialogResult.Cancel };
                case MessageBoxButtons.AbortRetryIgnore: return new[] { DialogResult.Abort, DialogResult.Retry, DialogResult.Ignore };
                default: return new[] { DialogResult.OK };
            }
        }

        private static string GetButtonText(DialogResult result)
        {
            switch (result)
            {
                case DialogResult.OK: return Lang.GetOrDefault("ok", "OK");
                case DialogResult.Cancel: return Lang.GetOrDefault("cancel", "Cancel");
                case DialogResult.Yes: return Lang.GetOrDefault("yes", "Yes");
                case DialogResult.No: return Lang.GetOrDefault("no", "No");
                default: return result.ToString();
            }
        }

        private static Icon GetIcon(MessageBoxIcon icon)
        {
            switch (icon)
            {
                case MessageBoxIcon.Error: return SystemIcons.Error;
                case MessageBoxIcon.Warning: return SystemIcons.Warning;
                case MessageBoxIcon.Question: return SystemIcons.Question;
                case MessageBoxIcon.Information: return SystemIcons.Information;
                default: return null;
            }
        }
    }
}
