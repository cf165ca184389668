/*
 * Gives small dialogs a fixed, auto-sized white window centred on its parent; derived forms fill
 * it through AddLabel and AddButton.
 */
using System.Drawing;
using System.Windows.Forms;
using Zenvitor.CommUtilities;

namespace Zenvitor.VideoDownloadCapture
{
    /// <summary>
    /// Plain fixed dialog the product's small windows are built on: a column of controls over a
    /// row of buttons.
    /// </summary>
    public class DialogForm : Form
    {
        /// <summary>
        /// Body fills the window and stacks controls from top to bottom.
        /// </summary>
        protected readonly FlowLayoutPanel Body = new FlowLayoutPanel { FlowDirection = FlowDirection.TopDown, AutoSize = true, Dock = DockStyle.Fill, Padding = new Padding(12) };
        /// <summary>
        /// Buttons are docked along the bottom and laid out right to left, so the first one added
        /// sits at the far right.
        /// </summary>
        protected readonly FlowLayoutPanel Buttons = new FlowLayoutPanel { FlowDirection = FlowDirection.RightToLeft, AutoSize = true, Dock = DockStyle.Bottom, Padding = new Padding(8) };

        public DialogForm()
        {
            Text = App.Name;
            Font = Fonts.Font12;
            BackColor = Color.White;
            FormBorderStyle = FormBorderStyle.FixedDialog;
            StartPosition = FormStartPosition.CenterParent;
            MinimizeBox = MaximizeBox = ShowInTaskbar = false;
            AutoSize = true;
            AutoSizeMode = AutoSizeMode.GrowAndShrink;
            Controls.Add(Body);
            Controls.Add(Buttons);
        }

        protected Button AddButton(string text, DialogResult result)
        {
            var button = new Button { Text = text, DialogResult = result, AutoSize = true };
            Buttons.Controls.Add(button);
            return button;
        }

        protected Label AddLabel(string text)
        {
            // Labels wrap at 420 px wide; a height of 0 leaves their height unlimited.
            var label = new Label { Text = text, AutoSize = true, MaximumSize = new Size(420, 0) };
            Body.Controls.Add(label);
            return label;
        }
    }
}
